' Reads column values from the current row of an IDataReader by ordinal. Null values and
' exceptions become defaults (empty string, zero, empty array), and exceptions are logged through
' AppContext.Logger instead of being thrown. Binary columns are read in chunks with GetBytes,
' either into a file or into a byte array. ReadIntColumnAll calls Read itself, so it uses up every
' remaining row of the reader.
Imports System.IO

Friend NotInheritable Class DataReaderHelper
    ''' <summary>
    ''' The reader must already be positioned on a row. The target file is created, or truncated if
    ''' it exists, and the column is copied in chunks of bufferSize bytes.
    ''' </summary>
    Friend Shared Sub SaveColumnBytesToFile(ByVal id As Integer, ByVal dr As IDataReader, ByVal strFilePath As String, ByVal bufferSize As Integer)
        Dim byteBuf As Byte() = New Byte(bufferSize - 1) {}
        Using stream As FileStream = New FileStream(strFilePath, FileMode.Create, FileAccess.Write)
            Using bw As BinaryWriter = New BinaryWriter(stream)
                Dim startIndex As Integer = 0
                Dim retval As Integer = Convert.ToInt32(dr.GetBytes(
                                                      id, startIndex, byteBuf, 0, bufferSize))

                ' A full chunk means more data may follow, and a short read ends the loop. For
                ' example, 10 bytes with bufferSize 4 reads 4, then 4, then 2. When the length is
                ' an exact multiple, the last GetBytes returns 0.
                While (retval = bufferSize)
                    bw.Write(byteBuf)
                    bw.Flush()
                    startIndex += bufferSize
                    retval = Convert.ToInt32(dr.GetBytes(
                                             id, startIndex, byteBuf, 0, bufferSize))
                End While

                ' Writes only the filled part of the final chunk, which is zero bytes when the
                ' length was an exact multiple.
                bw.Write(byteBuf, 0, retval)
                bw.Flush()
            End Using
        End Using
    End Sub

    Friend Shared Function ReadStringColumn(ByVal id As Integer, ByVal dr As IDataReader) As String
        Try
            If Not dr.IsDBNull(id) Then
                Return dr.GetString(id)
            End If
        Catch ex As Exception
            AppContext.Logger.LogMessage(1, StringTable.GetString(1423573933), New Object() {id.ToString, ex.Message.ToString})
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' The branch is chosen by the runtime type name of the value: one type converts directly, a
    ''' boolean gives 1 or 0, and anything else is parsed from its text. A null value or a failure
    ''' returns 0.
    ''' </summary>
    Friend Shared Function ReadIntColumn(ByVal id As Integer, ByVal dr As IDataReader) As Integer
        Dim retval As Integer = 0
        Try
            If dr.GetValue(id) IsNot DBNull.Value Then
                Dim obj As Object = dr.GetValue(id)
                Dim objType As String = obj.GetType.ToString
                If objType = StringTable.GetString(1423573869) Then
                    retval = Convert.ToInt32(obj)
                ElseIf objType = StringTable.GetString(1423573840) Then
                    retval = Convert.ToInt32(Convert.ToBoolean(obj))
                Else
                    retval = Integer.Parse(obj.ToString)
                End If
            End If
        Catch ex As Exception
            AppContext.Logger.LogMessage(1, StringTable.GetString(1423573829), New Object() {id.ToString, ex.Message})
        End Try
        Return retval
    End Function

    ''' <summary>
    ''' ReadIntColumn catches its own errors, so this catch only sees failures from Read. In that
    ''' case the values gathered so far are returned.
    ''' </summary>
    Friend Shared Function ReadIntColumnAll(ByVal id As Integer, ByVal dr As IDataReader) As IntList
        Dim retval As New IntList
        Try
            If Not dr Is Nothing Then
                While dr.Read
                    retval.Add(ReadIntColumn(id, dr))
                End While
            End If
        Catch ex As Exception
            AppContext.Logger.LogMessage(1, StringTable.GetString(1423573754), New Object() {id.ToString, ex.Message})
        End Try
        Return retval
    End Function

    Friend Shared Function ReadBinaryColumn(ByVal dr As IDataReader, ByRef data() As Byte, ByVal useStream As Boolean, ByVal i As Integer) As Integer
        Try
            ' Emptying data first makes a null column return a length of 0.
            ReDim data(-1)
            If Not dr.IsDBNull(i) Then
                Dim bufferSize As Integer = 131072
                Dim data2(bufferSize) As Byte
                Dim byteStream As New MemoryStream
                If useStream = True Then
                    Dim start As Integer = 0
                    Dim readed As Integer
                    Do
                        readed = Convert.ToInt32(dr.GetBytes(i, start, data2, 0, bufferSize))
                        start += readed
                        byteStream.Write(data2, 0, readed)
                    Loop While (readed = bufferSize)
                    data = byteStream.ToArray
                    byteStream.Dispose()
                Else
                    ' With a Nothing buffer, GetBytes returns the field's total length, which
                    ' sizes the array before the next call fills it.
                    ReDim data(Convert.ToInt32(dr.GetBytes(i, 0, Nothing, 0, Integer.MaxValue)) - 1)
                    dr.GetBytes(i, 0, data, 0, data.Length)
                End If
            End If
        Catch ex As Exception
            AppContext.Logger.LogMessage(1, StringTable.GetString(1423573698), New Object() {ex.ToString})
        Finally
        End Try
        Return data.Length
    End Function
End Class
