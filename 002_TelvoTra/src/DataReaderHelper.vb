Imports System.IO

''' <summary>
''' Reads columns of the current row. DBNull and read failures give 0, an empty string or an empty
''' array; the failures are logged. The data classes call it under the names kept below.
''' </summary>
Friend NotInheritable Class DataReaderHelper

    Friend Shared Function AnyString(ByVal index As Integer, ByVal reader As IDataReader) As String
        Try
            If Not reader.IsDBNull(index) Then Return Convert.ToString(reader.GetValue(index))
        Catch ex As Exception
            AppLogger.Logger.LogMessage(1, "Reading string column {0} failed: {1}", index.ToString, ex.Message)
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Whole numbers, Booleans (1 for True) and numeric text are read.
    ''' </summary>
    Friend Shared Function AnyInt32(ByVal index As Integer, ByVal reader As IDataReader) As Integer
        Try
            Dim value As Object = reader.GetValue(index)
            If value IsNot DBNull.Value Then
                If TypeOf value Is Boolean Then Return Convert.ToInt32(value)
                Return Integer.Parse(value.ToString)
            End If
        Catch ex As Exception
            AppLogger.Logger.LogMessage(1, "Reading integer column {0} failed: {1}", index.ToString, ex.Message)
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Reads the column of every remaining row; the values read before a failure are kept.
    ''' </summary>
    Friend Shared Function AnyIds(ByVal index As Integer, ByVal reader As IDataReader) As Ids
        Dim result As New Ids
        Try
            While reader IsNot Nothing AndAlso reader.Read
                result.Add(AnyInt32(index, reader))
            End While
        Catch ex As Exception
            AppLogger.Logger.LogMessage(1, "Reading ids of column {0} failed: {1}", index.ToString, ex.Message)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Reads a binary column into data and returns its length. Sequential access reads it in
    ''' chunks; otherwise its length is asked first and it is copied at once.
    ''' </summary>
    Friend Shared Function AnyByteArray(ByVal reader As IDataReader, ByRef data() As Byte, ByVal sequentialAccess As Boolean, ByVal index As Integer) As Integer
        ReDim data(-1)
        Try
            If Not reader.IsDBNull(index) Then
                If sequentialAccess Then
                    Const chunkSize As Integer = 131072
                    Dim buffer(chunkSize - 1) As Byte
                    Using stream As New MemoryStream
                        Dim offset As Long = 0
                        Dim count As Integer
                        Do
                            count = Convert.ToInt32(reader.GetBytes(index, offset, buffer, 0, chunkSize))
                            stream.Write(buffer, 0, count)
                            offset += count
                        Loop While count = chunkSize
                        data = stream.ToArray()
                    End Using
                Else
                    ReDim data(Convert.ToInt32(reader.GetBytes(index, 0, Nothing, 0, 0)) - 1)
                    reader.GetBytes(index, 0, data, 0, data.Length)
                End If
            End If
        Catch ex As Exception
            AppLogger.Logger.LogMessage(1, "Reading binary column {0} failed: {1}", index.ToString, ex.ToString)
        End Try
        Return data.Length
    End Function

    ''' <summary>
    ''' Writes a binary column to a file, chunkSize bytes at a time.
    ''' </summary>
    Friend Shared Sub AnyByteArray(ByVal index As Integer, ByVal reader As IDataReader, ByVal sFileName As String, ByVal chunkSize As Integer)
        Dim buffer(chunkSize - 1) As Byte
        Using stream As New FileStream(sFileName, FileMode.Create, FileAccess.Write)
            If reader.IsDBNull(index) Then Return
            Dim offset As Long = 0
            Dim count As Integer
            Do
                count = Convert.ToInt32(reader.GetBytes(index, offset, buffer, 0, chunkSize))
                stream.Write(buffer, 0, count)
                offset += count
            Loop While count = chunkSize
        End Using
    End Sub

    Friend Shared Function dataGetInt32OrDefault(ByVal index As Integer, ByVal reader As IDataReader) As Integer
        Return AnyInt32(index, reader)
    End Function

    Friend Shared Function dataReadByteArray(ByVal reader As IDataReader, ByRef data() As Byte, ByVal sequentialAccess As Boolean, ByVal index As Integer) As Integer
        Return AnyByteArray(reader, data, sequentialAccess, index)
    End Function

    Friend Shared Sub dataReadByteArray(ByVal index As Integer, ByVal reader As IDataReader, ByVal sFileName As String, ByVal chunkSize As Integer)
        AnyByteArray(index, reader, sFileName, chunkSize)
    End Sub

    Friend Shared Function GetInt32(ByVal index As Integer, ByVal reader As IDataReader) As Integer
        Return AnyInt32(index, reader)
    End Function

    Friend Shared Function GetString(ByVal index As Integer, ByVal reader As IDataReader) As String
        Return AnyString(index, reader)
    End Function

    Friend Shared Function RdrGetInteger(ByVal index As Integer, ByVal reader As IDataReader) As Integer
        Return AnyInt32(index, reader)
    End Function

    Friend Shared Function RdrGetString(ByVal index As Integer, ByVal reader As IDataReader) As String
        Return AnyString(index, reader)
    End Function

    Friend Shared Function ReadString(ByVal index As Integer, ByVal reader As IDataReader) As String
        Return AnyString(index, reader)
    End Function
End Class
