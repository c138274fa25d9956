''' <summary>
''' The number separators of the current culture, as TextHelper.ParseDecimal reads them.
''' </summary>
Friend NotInheritable Class MainForm

    Public Shared Function GetDecimalSeparator() As String
        Return Globalization.NumberFormatInfo.CurrentInfo.NumberDecimalSeparator
    End Function

    Public Shared Function GetThousendSeparator() As String
        Return Globalization.NumberFormatInfo.CurrentInfo.NumberGroupSeparator
    End Function

End Class
