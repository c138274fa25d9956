Namespace Part003
    ''' <summary>The log file and the ODBC provider of the file sender.</summary>
    Public Class SupportTests
        <Fact>
        Public Sub TheLogTakesMessagesUpToItsLevel()
            Dim folder As String = NewTempFolder()
            Try
                Dim log As New Logger("ab", folder, "x.log", 2)
                log.WriteLog(3, "not written")
                log.WriteLog(2, "value {0} of {1}", 5, "six")
                log.WriteLog(1, "{0}", New Object() {"an error"})

                Dim lines() As String = File.ReadAllLines(Path.Combine(folder, "x.log"))
                Assert.Equal(2, lines.Length)
                Assert.StartsWith("ABs", lines(0))
                Assert.EndsWith("value 5 of six", lines(0))
                Assert.EndsWith("an error", lines(1))
            Finally
                Directory.Delete(folder, True)
            End Try
        End Sub

        <Fact>
        Public Sub ANegativeDecimalKeepsItsFraction()
            Assert.Equal(-12.75, TextHelper.ParseDecimal("-12.75"))
        End Sub

        <Fact>
        Public Sub AnOdbcSourceThatCannotBeOpenedIsUnknown()
            Dim database As New OdbcDatabase("Driver={None};Server=localhost")
            Assert.Equal(DatabaseKind.Unknown, database.GetKind())
            Assert.Equal("Unknown", database.GetKindPrefix())
            Assert.Equal(-1, database.ExecuteNonQuery("select 1"))
            Assert.Null(database.ExecuteReader("select 1"))
        End Sub
    End Class
End Namespace
