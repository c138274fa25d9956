''' <summary>
''' What the ActiveX-style controls need for their host: colours as OLE colour numbers, and the
''' VB6 way of leaving a control, where losing the focus to the outside validates it.
''' </summary>
Partial Friend Class KeyStateAxHost

    ''' <summary>
    ''' The OLE colour number (&amp;HBBGGRR), as AxHost gives it; Mono's AxHost has no COM, so the
    ''' colour translator does the conversion.
    ''' </summary>
    Friend Shared Function ColorToOLE(ByVal value As Color) As Integer
        Return ColorTranslator.ToOle(value)
    End Function

    Friend Shared Function OleToColor(ByVal value As Integer) As Color
        Return ColorTranslator.FromOle(value)
    End Function

    ''' <summary>
    ''' Once the focus is outside the control, its container validates it.
    ''' </summary>
    Friend Shared Sub HandleLostFocus(ByVal control As Control)
        If control.ContainsFocus Then Return
        Dim container As ContainerControl = TryCast(control.GetContainerControl(), ContainerControl)
        If container IsNot Nothing Then container.Validate()
    End Sub

    ''' <summary>
    ''' Hooks the handler to LostFocus of the control and of every control inside it.
    ''' </summary>
    Friend Shared Sub ForAllControls(ByVal control As Control, ByVal handler As EventHandler)
        AddHandler control.LostFocus, handler
        For Each child As Control In control.Controls
            ForAllControls(child, handler)
        Next
    End Sub
End Class
