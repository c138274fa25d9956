Partial Friend Class WebSessionClient

    Public Function GetDatabase() As ArchiveDatabase Implements IImageService.GetDatabase
        Return New ArchiveDatabase(Me.DataAccess)
    End Function

    ''' <summary>
    ''' What the searchers need of the database: whether it is a database file, searched with the
    ''' short query, or a server database, whose query also names the database and the port; and
    ''' a reader for a query of their own.
    ''' </summary>
    Friend NotInheritable Class ArchiveDatabase
        Private ReadOnly m_gateway As IQueryGateway

        Friend Sub New(ByVal gateway As IQueryGateway)
            m_gateway = gateway
        End Sub

        Public Function HasFullTextIndex() As Boolean
            Return TypeOf m_gateway Is OleDbDataAccess
        End Function

        Public Function Key() As String
            Return m_gateway.GetDataSource()
        End Function

        Public Function CsKey() As Integer
            Return m_gateway.GetPageSize()
        End Function

        Public Function GetDataReader(ByVal sql As String) As IDataReader
            Return m_gateway.ExecuteSql(sql)
        End Function
    End Class

End Class
