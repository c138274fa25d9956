Partial Public NotInheritable Class PageRegistry

    ''' <summary>
    ''' The layout's items are rules, all of which must hold: the item's data is contained, case
    ''' ignored, in the file's name or text, or (an exportable item) is not. A layout without items
    ''' matches nothing; an item of another kind or alignment is logged and does not hold.
    ''' </summary>
    Private Function MatchesRules(ByVal emUnit As PageLayout, ByVal fileName As String, ByVal fileText As String) As Boolean
        Dim matches As Boolean = False
        For Each item As PageLayout.LayoutItem In emUnit.Items()
            matches = False
            If item.GetAlignment() = PageLayout.LayoutItem.ItemAlignment.Contains AndAlso item.GetKind() = PageLayout.LayoutItem.ItemKind.Content Then
                matches = TextSystemHelpers.ContainsIgnoreCase(fileText, item.GetData())
            ElseIf item.GetAlignment() = PageLayout.LayoutItem.ItemAlignment.Contains AndAlso item.GetKind() = PageLayout.LayoutItem.ItemKind.Name Then
                matches = TextSystemHelpers.ContainsIgnoreCase(fileName, item.GetData())
            Else
                AppContext.Log.LogMessage(1, "Rule {0} of layout {1} can't be evaluated", item.GetData(), emUnit.Name())
                Exit For
            End If
            If item.IsExportable() Then matches = Not matches
            If Not matches Then Exit For
        Next
        Return matches
    End Function

End Class
