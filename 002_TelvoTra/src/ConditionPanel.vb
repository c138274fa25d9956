Imports TelvoTra.FTR

''' <summary>
''' The condition list of the rules wizard: one row a condition, each with the document property
''' to test, the match type and the argument, and buttons to add a row after it or remove it.
''' </summary>
Public Class ConditionPanel
    Inherits Panel

    Public Class DocumentProperty
        Public ReadOnly Value As Integer
        Public ReadOnly Text As String

        Public Sub New(ByVal value As Integer, ByVal text As String)
            Me.Value = value
            Me.Text = text
        End Sub

        Public Overrides Function ToString() As String
            Return Text
        End Function
    End Class

    Public Class MatchType
        Public ReadOnly ConditionCompareType As Integer
        Public ReadOnly Text As String
        Public ReadOnly Negate As Boolean

        Public Sub New(ByVal compareType As Integer, ByVal text As String, ByVal negate As Boolean)
            ConditionCompareType = compareType
            Me.Text = text
            Me.Negate = negate
        End Sub

        Public Overrides Function ToString() As String
            Return Text
        End Function
    End Class

    ''' <summary>
    ''' Setting Cancel keeps the condition.
    ''' </summary>
    Public Class RemoveConditionEventArgs
        Inherits EventArgs
        Public Cancel As Boolean
    End Class

    Public Event OnAddCondition(ByVal sender As ConditionItem, ByVal e As EventArgs)
    Public Event OnRemoveCondition(ByVal sender As ConditionItem, ByVal e As RemoveConditionEventArgs)

    Public ReadOnly DocumentProperties As New List(Of DocumentProperty)
    Public ReadOnly MatchTypes As New List(Of MatchType)
    Private m_conditions As New List(Of ConditionItem)

    Public Sub New(ByVal container As System.ComponentModel.IContainer)
        container.Add(Me)
    End Sub

    Public ReadOnly Property Conditions() As List(Of ConditionItem)
        Get
            Return m_conditions
        End Get
    End Property

    Public ReadOnly Property ConditionCount() As Integer
        Get
            Return m_conditions.Count
        End Get
    End Property

    ''' <summary>
    ''' A condition without property, match type or argument is invalid.
    ''' </summary>
    Public ReadOnly Property HasInvalidConditions() As Boolean
        Get
            Return m_conditions.Exists(Function(c) c.DocumentProperty Is Nothing OrElse c.MatchType Is Nothing OrElse c.Argument.Length = 0)
        End Get
    End Property

    Public Function GetMatchType(ByVal compareType As ProcessingRule.Condition.ConditionCompareTypeEnum, ByVal negate As Boolean) As MatchType
        Return MatchTypes.Find(Function(m) m.ConditionCompareType = compareType AndAlso m.Negate = negate)
    End Function

    Public Function GetDocumentProperty(ByVal field As ProcessingRule.Condition.PropertyFieldsEnum) As DocumentProperty
        Return DocumentProperties.Find(Function(p) p.Value = field)
    End Function

    ''' <summary>
    ''' Adds a row at the end, set to the first property and match type.
    ''' </summary>
    Public Function AddCondition() As ConditionItem
        Return InsertCondition(m_conditions.Count)
    End Function

    Private Function InsertCondition(ByVal index As Integer) As ConditionItem
        Dim item As New ConditionItem(Me)
        m_conditions.Insert(index, item)
        Controls.Add(item)
        ArrangeRows()
        RaiseEvent OnAddCondition(item, EventArgs.Empty)
        Return item
    End Function

    ''' <summary>
    ''' Removes every row, without asking.
    ''' </summary>
    Public Sub Clear()
        For Each item As ConditionItem In m_conditions
            Controls.Remove(item)
            item.Dispose()
        Next
        m_conditions.Clear()
    End Sub

    Friend Sub AddAfter(ByVal item As ConditionItem)
        InsertCondition(m_conditions.IndexOf(item) + 1)
    End Sub

    Friend Sub Remove(ByVal item As ConditionItem)
        Dim e As New RemoveConditionEventArgs
        RaiseEvent OnRemoveCondition(item, e)
        If e.Cancel Then Return
        m_conditions.Remove(item)
        Controls.Remove(item)
        item.Dispose()
        ArrangeRows()
    End Sub

    Private Sub ArrangeRows()
        For i As Integer = 0 To m_conditions.Count - 1
            m_conditions(i).SetBounds(0, i * ConditionItem.RowHeight + AutoScrollPosition.Y, ClientSize.Width, ConditionItem.RowHeight)
        Next
    End Sub
End Class

''' <summary>
''' One row of the condition list.
''' </summary>
Public Class ConditionItem
    Inherits UserControl

    Friend Const RowHeight As Integer = 28

    Private m_owner As ConditionPanel
    Private m_property As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 120}
    Private m_match As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 110}
    Private m_argument As New TextBox With {.Width = 110}
    Private WithEvents m_add As New Button With {.Text = "+", .Width = 24}
    Private WithEvents m_remove As New Button With {.Text = "-", .Width = 24}

    Friend Sub New(ByVal owner As ConditionPanel)
        m_owner = owner
        m_property.Items.AddRange(owner.DocumentProperties.ToArray())
        m_match.Items.AddRange(owner.MatchTypes.ToArray())
        If m_property.Items.Count > 0 Then m_property.SelectedIndex = 0
        If m_match.Items.Count > 0 Then m_match.SelectedIndex = 0
        Dim row As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .WrapContents = False}
        row.Controls.AddRange(New Control() {m_property, m_match, m_argument, m_add, m_remove})
        Controls.Add(row)
    End Sub

    Public Property Argument() As String
        Get
            Return m_argument.Text
        End Get
        Set(ByVal value As String)
            m_argument.Text = value
        End Set
    End Property

    Public Property DocumentProperty() As ConditionPanel.DocumentProperty
        Get
            Return CType(m_property.SelectedItem, ConditionPanel.DocumentProperty)
        End Get
        Set(ByVal value As ConditionPanel.DocumentProperty)
            m_property.SelectedItem = value
        End Set
    End Property

    Public Property MatchType() As ConditionPanel.MatchType
        Get
            Return CType(m_match.SelectedItem, ConditionPanel.MatchType)
        End Get
        Set(ByVal value As ConditionPanel.MatchType)
            m_match.SelectedItem = value
        End Set
    End Property

    ''' <summary>
    ''' A selected row has the focus in its argument box.
    ''' </summary>
    Public Property Selected() As Boolean
        Get
            Return m_argument.Focused
        End Get
        Set(ByVal value As Boolean)
            If value Then m_argument.Select()
        End Set
    End Property

    Private Sub OnAdd(ByVal sender As Object, ByVal e As EventArgs) Handles m_add.Click
        m_owner.AddAfter(Me)
    End Sub

    Private Sub OnRemove(ByVal sender As Object, ByVal e As EventArgs) Handles m_remove.Click
        m_owner.Remove(Me)
    End Sub
End Class
