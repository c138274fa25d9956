Partial Friend Class WebSessionClient

    ''' <summary>
    ''' The document a page belongs to; 0 when there is no such page.
    ''' </summary>
    Public Overridable Function GetDocumentId(ByVal pageId As Integer) As Integer Implements IImageService.GetDocumentId
        Using rs As IDataReader = Me.DataAccess.ExecuteQueryReader(QueryId.GetDocumentIdQuery, pageId.ToString())
            If rs IsNot Nothing AndAlso rs.Read Then Return DataReaderHelper.ReadIntColumn(0, rs)
        End Using
        Return 0
    End Function

    ''' <summary>
    ''' The number of a page in its document; 0 when there is no such page.
    ''' </summary>
    Public Overridable Function GetPageNumber(ByVal pageId As Integer) As Integer Implements IImageService.GetPageNumber
        Using rs As IDataReader = Me.DataAccess.ExecuteQueryReader(QueryId.GetPageNrQuery, pageId.ToString())
            If rs IsNot Nothing AndAlso rs.Read Then Return DataReaderHelper.ReadIntColumn(0, rs)
        End Using
        Return 0
    End Function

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
