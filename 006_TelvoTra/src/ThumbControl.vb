' Supports a thumbnail list control with a set of item renderers, a label-and-object holder, a
' property-grid converter, a designer code serializer, a per-item value holder and a resource
' accessor. One renderer paints a diagnostic overlay: boundary and focus hatches on items, plus a
' panel with memory growth since the renderer was built, cache size, mouse and modifier-key state,
' and the hit-test result under the cursor. The serializer adds SetColumnHeader calls after the
' base designer output, but only for columns that differ from their defaults. ResourceStrings
' shares one lazily created ResourceManager and one culture across all its lookups.
Imports System.CodeDom
Imports System.ComponentModel
Imports System.ComponentModel.Design.Serialization
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Globalization
Imports System.Resources
Imports TelvoTra.ThumbViewer

#Region "Renderers"

''' <summary>
''' The memory baseline is read once in the constructor, so the Delta shown later is growth since
''' this renderer was created, not since the process started.
''' </summary>
Friend NotInheritable Class MemoryOverlayRenderer
    Inherits ThumbControl.ItemRenderer

    Private baseprivate As Long

    Public Sub New()
        Dim newprivate As Process = Process.GetCurrentProcess()
        ' Refresh drops any cached process figures, so PrivateMemorySize64 reflects the current
        ' value.
        newprivate.Refresh()
        baseprivate = newprivate.PrivateMemorySize64
    End Sub

    Public Overrides Sub DrawItem(ByVal g As Graphics, ByVal item As ThumbItem, ByVal state As ItemState, ByVal bounds As Rectangle)
        ' The hatches are filled before MyBase.DrawItem runs, so the base drawing lands on top of
        ' them. An item that is both a boundary item and the focused item gets both hatches, green
        ' first and then red.
        If item.Index = Control.ViewLayout.FirstVisibleIndex OrElse item.Index = Control.ViewLayout.LastVisibleIndex Then
            Using br As Brush = New HatchBrush(HatchStyle.BackwardDiagonal, Color.Green, Color.Transparent)
                g.FillRectangle(br, bounds)
            End Using
        End If
        If item.Index = Control.ViewLayout.FocusedIndex OrElse item.Index = Control.ViewLayout.LeadIndex Then
            Using br As Brush = New HatchBrush(HatchStyle.ForwardDiagonal, Color.Red, Color.Transparent)
                g.FillRectangle(br, bounds)
            End Using
        End If

        MyBase.DrawItem(g, item, state, bounds)
    End Sub

    Public Overrides Sub DrawDiagnostics(ByVal g As Graphics, ByVal bounds As Rectangle)
        Dim newprivate As Process = Process.GetCurrentProcess()
        newprivate.Refresh()
        ' Clamped at zero so that a shrinking process shows no negative delta: with a base of 50
        ' MB and a current value of 45 MB, Delta reads 0 rather than -5 MB.
        Dim deltaPrivate As Long = Math.Max(0L, newprivate.PrivateMemorySize64 - baseprivate)

        Dim sInfo As String = String.Format("Base: {0} - Delta: {1} - Cache: {2}", Utility.FormatSize(baseprivate), Utility.FormatSize(deltaPrivate), Utility.FormatSize(Control.ThumbnailCache.GetCacheSize()))
        Dim sz As SizeF = g.MeasureString(sInfo, Owner.Font)

        ' The panel is 115 px wide and starts 120 px left of the client's right edge, which leaves
        ' a 5 px right margin; its height comes from the measured text.
        Dim rc As Rectangle = New Rectangle(ClientRectangle.Right - 120, ClientRectangle.Top + 5, 115, CInt(Fix(sz.Height)))

        Using br As Brush = New SolidBrush(Color.FromArgb(220, Color.LightGray))
            g.FillRectangle(br, rc)
        End Using
        Using pn As Pen = New Pen(Color.FromArgb(128, Color.Gray))
            g.DrawRectangle(pn, rc)
        End Using

        g.DrawString(sInfo, Owner.Font, Brushes.Black, rc.Location)

        ' A second box is placed 10 px below the first, with a fixed height of 125 px, to hold the
        ' mouse-button squares and five text lines.
        rc = New Rectangle(ClientRectangle.Right - 120, ClientRectangle.Top + 5 + CInt(Fix(sz.Height)) + 10, 115, 125)

        Using br As Brush = New SolidBrush(Color.FromArgb(220, Color.LightGray))
            g.FillRectangle(br, rc)
        End Using
        Using pn As Pen = New Pen(Color.FromArgb(128, Color.Gray))
            g.DrawRectangle(pn, rc)
        End Using

        ' There are two 15x15 squares, for the left and right mouse buttons, and each is filled
        ' only while its button is down. The two 15 px offsets put the right square 30 px from the
        ' left one, leaving a 15 px gap, and the later offset of -30,22 returns to the left column
        ' 22 px lower for the text lines.
        rc = New Rectangle(rc.Left + 5, rc.Top + 5, 15, 15)
        If Control.KeyboardState.LeftButtonPressed Then
            g.FillRectangle(Brushes.DarkGray, rc)
        End If
        g.DrawRectangle(Pens.Black, rc)
        rc.Offset(15, 0)
        rc.Offset(15, 0)
        If Control.KeyboardState.RightButtonPressed Then
            g.FillRectangle(Brushes.DarkGray, rc)
        End If
        g.DrawRectangle(Pens.Black, rc)
        rc.Offset(-30, 22)

        Dim clr As Color = Color.Gray
        If Control.KeyboardState.ControlButtonPressed Then clr = Color.Black

        Using br As Brush = New SolidBrush(clr)
            g.DrawString("Control", Control.Font, br, rc.Location)
        End Using
        rc.Offset(0, 12)

        clr = Color.Gray
        If Control.KeyboardState.ShiftButtonPressed Then clr = Color.Black

        Using br As Brush = New SolidBrush(clr)
            g.DrawString("Shift", Control.Font, br, rc.Location)
        End Using
        rc.Offset(0, 20)

        Dim info As ThumbControl.HitInfo = Nothing

        ' The mouse position is converted to client coordinates before HitTest, which fills info
        ' by reference. Each line below is drawn black when its area flag is set and gray
        ' otherwise.
        Control.HitTest(Control.PointToClient(System.Windows.Forms.Control.MousePosition), info)

        clr = Color.Gray
        If info.InItemArea Then clr = Color.Black

        Using br As Brush = New SolidBrush(clr)
            g.DrawString("Item Index " + info.ItemIndex.ToString() + ":", Control.Font, br, rc.Location)
        End Using
        rc.Offset(0, 12)

        clr = Color.Gray
        If info.InHeaderArea Then clr = Color.Black

        Using br As Brush = New SolidBrush(clr)
            g.DrawString("Column Index " + info.ColumnIndex.ToString() + ":", Control.Font, br, rc.Location)
        End Using
        rc.Offset(0, 12)

        clr = Color.Gray
        If info.InPaneArea Then clr = Color.Black

        Using br As Brush = New SolidBrush(clr)
            g.DrawString("Pane:" + If(info.PaneBorder, " on border", String.Empty), Control.Font, br, rc.Location)
        End Using
        rc.Offset(0, 12)

    End Sub

End Class

Friend Module ItemRenderers

    ''' <summary>
    ''' Adds nothing to the base renderer, so every drawing call falls through to
    ''' ThumbControl.ItemRenderer.
    ''' </summary>
    Friend NotInheritable Class DefaultItemRenderer
        Inherits ThumbControl.ItemRenderer

        Public Sub New()
        End Sub

    End Class

    Friend NotInheritable Class TextItemRenderer
        Inherits ThumbControl.ItemRenderer

        Private m_TextPadding As Integer
        Private m_LineHeight As Integer
        Private m_TextFont As Font
        Private m_Measured As Boolean

        Public Sub New()
        End Sub

    End Class

    Friend NotInheritable Class GridItemRenderer
        Inherits ThumbControl.ItemRenderer

        Private m_Padding As Integer
        Private m_CellSize As Integer

        ''' <summary>
        ''' When no size is given the cell size is 20; padding is always 4, whatever cell size is
        ''' passed.
        ''' </summary>
        Public Sub New()
            Me.New(20)
        End Sub

        Public Sub New(ByVal cellSize As Integer)
            m_CellSize = cellSize
            m_Padding = 4
        End Sub

    End Class

    Friend NotInheritable Class EmptyItemRenderer
        Inherits ThumbControl.ItemRenderer

        Public Sub New()
        End Sub

    End Class

    Friend NotInheritable Class LabelItemRenderer
        Inherits ThumbControl.ItemRenderer

        Private m_LabelFont As Font
        Private m_LabelWidth As Integer
        Private m_LabelHeight As Integer

        ''' <summary>
        ''' When no width is given the label width is 150.
        ''' </summary>
        Public Sub New()
            Me.New(150)
        End Sub

        Public Sub New(ByVal labelWidth As Integer)
            m_LabelWidth = labelWidth
        End Sub

        ''' <summary>
        ''' The label font is disposed first, and only if it was ever created; base cleanup runs
        ''' afterwards either way.
        ''' </summary>
        Public Overrides Sub Dispose()
            If m_LabelFont IsNot Nothing Then
                m_LabelFont.Dispose()
            End If
            MyBase.Dispose()
        End Sub

    End Class

    Friend NotInheritable Class ShadowItemRenderer
        Inherits ThumbControl.ItemRenderer

        Private m_ShadowDepth As Single

        ''' <summary>
        ''' The default shadow depth is 0.5.
        ''' </summary>
        Public Sub New()
            Me.New(0.5F)
        End Sub

        Public Sub New(ByVal shadowDepth As Single)
            ' Negative depths are clamped to zero, so New(-1) stores 0, while positive values are
            ' kept as passed.
            If shadowDepth < 0.0F Then
                shadowDepth = 0.0F
            End If
            m_ShadowDepth = shadowDepth
        End Sub

    End Class

End Module

#End Region

#Region "ComboBox"

''' <summary>
''' The tag can be set only through the constructor, because SetTag is private, while the label can
''' be changed at any time through SetLabel.
''' </summary>
Friend NotInheritable Class TagHolder
    Private m_Tag As Object

    Private m_Label As String

    Public Sub New(ByVal tag As Object)
        SetTag(tag)
    End Sub

    Public Function GetTag() As Object
        Return m_Tag
    End Function

    Private Sub SetTag(ByVal value As Object)
        m_Tag = value
    End Sub

    Public Function GetLabel() As String
        Return m_Label
    End Function

    Public Sub SetLabel(ByVal value As String)
        m_Label = value
    End Sub

End Class

#End Region

#Region "TypeConverter"

Friend NotInheritable Class ThumbItemTypeConverter
    Inherits TypeConverter

    Public Overrides Function CanConvertTo(ByVal context As ITypeDescriptorContext, ByVal destinationType As Type) As Boolean
        ' String conversion is reported as supported for any value, even though only ItemStyle
        ' gets special text in ConvertTo.
        If destinationType Is GetType(String) Then
            Return True
        End If

        Return MyBase.CanConvertTo(context, destinationType)
    End Function

    Public Overrides Function ConvertTo(ByVal context As ITypeDescriptorContext, ByVal culture As CultureInfo, ByVal value As Object, ByVal destinationType As Type) As Object
        ' Any ItemStyle, whatever its contents, is shown as the fixed text "(Expand)". All other
        ' values and target types fall through to the base converter.
        If TypeOf value Is ThumbControl.ItemStyle AndAlso destinationType Is GetType(String) Then
            Return "(Expand)"
        End If

        Return MyBase.ConvertTo(context, culture, value, destinationType)
    End Function

End Class

#End Region

#Region "Serializer"

Friend NotInheritable Class ThumbControlCodeSerializer
    Inherits CodeDomSerializer

    Public Overrides Function Deserialize(ByVal manager As IDesignerSerializationManager, ByVal codeObject As Object) As Object
        ' Deserialization is left entirely to the serializer registered for ThumbControl's base
        ' type.
        Dim baseSerializer As CodeDomSerializer = DirectCast(manager.GetSerializer(GetType(ThumbControl).BaseType, GetType(CodeDomSerializer)), CodeDomSerializer)
        Return baseSerializer.Deserialize(manager, codeObject)
    End Function

    ''' <summary>
    ''' Builds on the base-type serializer's output. When that output is a statement list, the
    ''' method appends SetColumnHeader(type, text, width, displayIndex, visible) calls to it; when
    ''' it is anything else, the method falls back to MyBase.Serialize and adds nothing.
    ''' </summary>
    Public Overrides Function Serialize(ByVal manager As IDesignerSerializationManager, ByVal value As Object) As Object
        Dim baseSerializer As CodeDomSerializer = DirectCast(manager.GetSerializer(GetType(ThumbControl).BaseType, GetType(CodeDomSerializer)), CodeDomSerializer)
        Dim codeObject As Object = baseSerializer.Serialize(manager, value)
        If TypeOf codeObject Is CodeStatementCollection Then
            Dim statements As CodeStatementCollection = DirectCast(codeObject, CodeStatementCollection)
            Dim targetObject As CodeExpression = Me.SerializeToExpression(manager, value)
            If targetObject IsNot Nothing AndAlso TypeOf value Is ThumbControl Then
                Dim index As Integer = 0
                For Each column As ThumbControl.ImageListViewColumnHeader In DirectCast(value, ThumbControl).Columns
                    ' A column counts as default when its text equals DefaultText, its width is
                    ' 100, its DisplayIndex equals its position, and it is visible exactly when
                    ' its position is below 4. For example, a visible column at position 5
                    ' differs, because (5 < 4) is False, so a call is written for it.
                    If Not (column.Text = column.DefaultText) OrElse column.Width <> 100 OrElse column.DisplayIndex <> index OrElse (index < 4) <> column.Visible Then
                        Dim parameters As CodeExpression() = New CodeExpression(4) {}
                        ' The ColumnType argument is written as a field reference named by
                        ' Enum.GetName, so the generated code reads as a ColumnType member rather
                        ' than a number.
                        parameters(0) = New CodeFieldReferenceExpression(New CodeTypeReferenceExpression(GetType(ColumnType)), [Enum].GetName(GetType(ColumnType), column.Type))
                        parameters(1) = New CodePrimitiveExpression(column.Text)
                        parameters(2) = New CodePrimitiveExpression(column.Width)
                        parameters(3) = New CodePrimitiveExpression(column.DisplayIndex)
                        parameters(4) = New CodePrimitiveExpression(column.Visible)
                        Dim methodCall As CodeMethodInvokeExpression = New CodeMethodInvokeExpression(targetObject, "SetColumnHeader", parameters)
                        ' When the text is still the default, the text argument is removed, and
                        ' the emitted call has four arguments: type, width, display index and
                        ' visibility.
                        If column.Text = column.DefaultText Then
                            methodCall.Parameters.RemoveAt(1)
                        End If
                        statements.Add(methodCall)
                    End If
                    ' The index counts every column, including the ones skipped, so it always
                    ' equals the column's position in Columns.
                    index += 1
                Next
            End If
            Return codeObject
        End If

        Return MyBase.Serialize(manager, value)
    End Function

End Class

#End Region

#Region "SubItemCache"

''' <summary>
''' The data object is fixed at construction, because SetData is private. Title, description, byte
''' count, thumbnail size and scale factor can be set later.
''' </summary>
Friend NotInheritable Class ItemValues
    Private m_Data As Object

    Private m_Title As String

    Private m_Description As String

    Private m_ByteCount As Long

    Private m_ThumbSize As Size

    Private m_ScaleFactor As SizeF

    Public Sub New(ByVal data As Object)
        SetData(data)
    End Sub

    Public Function GetData() As Object
        Return m_Data
    End Function

    Private Sub SetData(ByVal value As Object)
        m_Data = value
    End Sub

    Public Function GetTitle() As String
        Return m_Title
    End Function

    Public Sub SetTitle(ByVal value As String)
        m_Title = value
    End Sub

    Public Function GetDescription() As String
        Return m_Description
    End Function

    Public Sub SetDescription(ByVal value As String)
        m_Description = value
    End Sub

    Public Function GetByteCount() As Long
        Return m_ByteCount
    End Function

    Public Sub SetByteCount(ByVal value As Long)
        m_ByteCount = value
    End Sub

    Public Function GetThumbSize() As Size
        Return m_ThumbSize
    End Function

    Public Sub SetThumbSize(ByVal value As Size)
        m_ThumbSize = value
    End Sub

    Public Function GetScaleFactor() As SizeF
        Return m_ScaleFactor
    End Function

    Public Sub SetScaleFactor(ByVal value As SizeF)
        m_ScaleFactor = value
    End Sub

End Class

#End Region

#Region "Resources"

<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"),
 Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>
Friend NotInheritable Class ResourceStrings

    ''' <summary>
    ''' The manager is shared by every accessor below; it is created on the first GetResourceManager
    ''' call and reused after that.
    ''' </summary>
    Private Shared resourceMan As ResourceManager

    ''' <summary>
    ''' While this is Nothing, ResourceManager lookups use the current UI culture;
    ''' SetResourceCulture changes the culture for all later lookups.
    ''' </summary>
    Private Shared resourceCulture As CultureInfo

    Friend Sub New()
    End Sub

    Friend Shared Function GetResourceManager() As ResourceManager
        If Object.ReferenceEquals(resourceMan, Nothing) Then
            ' The manager looks up resources under the base name "My.Resources" in the assembly
            ' that contains this class.
            Dim temp As ResourceManager = New ResourceManager("My.Resources", GetType(ResourceStrings).Assembly)
            resourceMan = temp
        End If
        Return resourceMan
    End Function

    Friend Shared Function GetResourceCulture() As CultureInfo
        Return resourceCulture
    End Function

    Friend Shared Sub SetResourceCulture(ByVal value As CultureInfo)
        resourceCulture = value
    End Sub

    Friend Shared Function GetText01() As String
        ' GetString returns Nothing when no resource of this name exists, and every GetText
        ' accessor follows the same pattern.
        Return GetResourceManager().GetString("Browser_ThumbsDBWarning", resourceCulture)
    End Function

    Friend Shared Function GetText02() As String
        Return GetResourceManager().GetString("Configure_Edit", resourceCulture)
    End Function

    Friend Shared Function GetText03() As String
        Return GetResourceManager().GetString("Configure_EditCancel", resourceCulture)
    End Function

    Friend Shared Function GetText04() As String
        Return GetResourceManager().GetString("Configure_EditDone", resourceCulture)
    End Function

    Friend Shared Function GetText05() As String
        Return GetResourceManager().GetString("Configure_EditDoneDelta", resourceCulture)
    End Function

    Friend Shared Function GetText06() As String
        Return GetResourceManager().GetString("Configure_EditInspect", resourceCulture)
    End Function

    Friend Shared Function GetText07() As String
        Return GetResourceManager().GetString("Configure_EditInspectDelta", resourceCulture)
    End Function

    Friend Shared Function GetText08() As String
        Return GetResourceManager().GetString("Configure_Preview", resourceCulture)
    End Function

    Friend Shared Function GetText09() As String
        Return GetResourceManager().GetString("Configure_StartDebug", resourceCulture)
    End Function

    Friend Shared Function GetText10() As String
        Return GetResourceManager().GetString("Configure_StopDebug", resourceCulture)
    End Function

    Friend Shared Function GetText11() As String
        Return GetResourceManager().GetString("Configure_Terminated", resourceCulture)
    End Function

    Friend Shared Function GetText12() As String
        Return GetResourceManager().GetString("Option_Checkboxes", resourceCulture)
    End Function

    Friend Shared Function GetText13() As String
        Return GetResourceManager().GetString("Option_Grouping", resourceCulture)
    End Function

    Friend Shared Function GetText14() As String
        Return GetResourceManager().GetString("Option_ListBackColor", resourceCulture)
    End Function

    Friend Shared Function GetText15() As String
        Return GetResourceManager().GetString("Option_ListFont", resourceCulture)
    End Function

    Friend Shared Function GetText16() As String
        Return GetResourceManager().GetString("Option_ListForeColor", resourceCulture)
    End Function

    Friend Shared Function GetText17() As String
        Return GetResourceManager().GetString("Option_SelectionBox", resourceCulture)
    End Function

    Friend Shared Function GetText18() As String
        Return GetResourceManager().GetString("Option_Visual_Selection", resourceCulture)
    End Function

    Friend Shared Function GetText19() As String
        Return GetResourceManager().GetString("Option_VisualDefault", resourceCulture)
    End Function

    Friend Shared Function GetText20() As String
        Return GetResourceManager().GetString("Option_VisualExtended", resourceCulture)
    End Function

    Friend Shared Function GetImage01() As Bitmap
        ' CType of a missing resource yields Nothing. If the stored object is not a Bitmap, the
        ' cast throws InvalidCastException.
        Dim obj As Object = GetResourceManager().GetObject("VSIuiLibRes1606", resourceCulture)
        Return CType(obj, Bitmap)
    End Function

    Friend Shared Function GetImage02() As Bitmap
        Dim obj As Object = GetResourceManager().GetObject("VSIuiLibRes1608", resourceCulture)
        Return CType(obj, Bitmap)
    End Function

    Friend Shared Function GetText21() As String
        Return GetResourceManager().GetString("VSProjectRes1343", resourceCulture)
    End Function

End Class

#End Region
