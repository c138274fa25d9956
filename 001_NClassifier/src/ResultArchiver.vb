Imports System.IO
Imports TelvoTra.Utils

''' <summary>
''' Saves the result data of an item, a blob column of a reader's current row, to a file.
''' </summary>
Friend NotInheritable Class ResultArchiver

    Private m_objLog As Log

    Friend Sub New(ByVal objLog As Log)
        m_objLog = objLog
    End Sub

    ''' <summary>
    ''' Reads the blob in chunks of chunkSize bytes and writes them to fileName; a null column
    ''' leaves the file empty and is logged.
    ''' </summary>
    Friend Sub SaveBlob(ByVal reader As IDataReader, ByVal index As Integer, ByVal fileName As String, ByVal chunkSize As Integer)
        Dim bytChunk(chunkSize - 1) As Byte
        Using writer As New BinaryWriter(New FileStream(fileName, FileMode.Create, FileAccess.Write))
            If IsDBNull(reader(index)) Then
                m_objLog.LogMessage(1, "No result data for {0}", fileName)
            Else
                Dim lngOffset As Long = 0
                Dim intSize As Integer = Convert.ToInt32(reader.GetBytes(index, lngOffset, bytChunk, 0, chunkSize))
                Do While intSize > 0
                    writer.Write(bytChunk, 0, intSize)
                    lngOffset += intSize
                    intSize = Convert.ToInt32(reader.GetBytes(index, lngOffset, bytChunk, 0, chunkSize))
                Loop
            End If
        End Using
    End Sub

End Class
