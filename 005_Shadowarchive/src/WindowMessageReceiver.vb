''' <summary>
''' Tool window with no control box or taskbar button; debugListBox holds the messages.
''' </summary>
Public Class WindowMessageReceiver

    ''' <summary>
    ''' A text that another program hands this window (WM_COPYDATA, as UTF-16) is added to the list.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        Const WM_COPYDATA As Integer = &H4A
        If m.Msg = WM_COPYDATA Then
            Dim data As NativeWindow.CopyDataStruct = CType(m.GetLParam(GetType(NativeWindow.CopyDataStruct)), NativeWindow.CopyDataStruct)
            debugListBox.Items.Add(Runtime.InteropServices.Marshal.PtrToStringUni(data.Payload, data.DataSize \ 2).TrimEnd(ControlChars.NullChar))
        End If
        MyBase.WndProc(m)
    End Sub

End Class
