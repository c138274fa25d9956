Imports System.IO
Imports System.Reflection

''' <summary>
''' Version and build date of the executing assembly
''' </summary>
Friend NotInheritable Class BuildInfo
    ''' <summary>
    ''' Cached on first use; GetVersion and GetBuildDate both derive from it, so every value
    ''' describes the same executing assembly.
    ''' </summary>
    Private Shared _Assembly As Assembly = Nothing
    Private Shared _Version As Version = Nothing
    Private Shared _BuildDate As Date? = Nothing

    ''' <summary>
    ''' Returns version number and build date of the assembly as text.
    ''' </summary>
    Public Shared Function GetVersionText() As String
        Dim res As String = GetVersion.Major & StringTable.GetString(1423638855) _
            & GetVersion.Minor & StringTable.GetString(1423638855) _
            & GetVersion.Build & StringTable.GetString(1423638855) _
            & GetVersion.Revision
        res = res & StringTable.GetString(1423638847) & FormatDateTime(GetBuildDate, DateFormat.GeneralDate)
        Return res
    End Function

    Public Shared Function GetAssembly() As Assembly
        If _Assembly Is Nothing Then
            _Assembly = Assembly.GetExecutingAssembly()
        End If
        Return _Assembly
    End Function

    Public Shared Function GetVersion() As Version
        If _Version Is Nothing Then
            _Version = GetAssembly.GetName.Version
        End If
        Return _Version
    End Function

    Public Shared Function GetBuildDate() As Date
        If Not _BuildDate.HasValue Then
            _BuildDate = RetrieveLinkerTimestamp(GetAssembly.Location)
        End If
        Return CDate(_BuildDate)
    End Function

    ''' <summary>
    ''' Reads PE header to get file date
    ''' </summary>
    Private Shared Function RetrieveLinkerTimestamp(ByVal filePath As String) As DateTime
        ' Offset 60 of the DOS header holds the file position of the PE signature. The linker
        ' timestamp lies 8 bytes past it, after the 4-byte signature and two 2-byte COFF fields.
        Dim PE_HEADER_OFFSET As Integer = 60
        Dim LINKER_TIMESTAMP_OFFSET As Integer = 8
        Dim b(2047) As Byte
        Dim s As FileStream = Nothing

        Try
            s = New FileStream(filePath, FileMode.Open, FileAccess.Read)
            ' Only the first 2048 bytes are read, so the PE header position plus 12 must fall
            ' inside this buffer or ToInt32 below throws.
            s.Read(b, 0, 2048)
        Finally
            If s IsNot Nothing Then
                s.Close()
            End If
        End Try

        Dim i As Integer = BitConverter.ToInt32(b, PE_HEADER_OFFSET)
        Dim Secondsd As Integer = BitConverter.ToInt32(b, i + LINKER_TIMESTAMP_OFFSET)
        ' The stamp counts seconds since 1970-01-01 UTC: 86400 gives 2 January 1970 00:00, and
        ' then the local UTC offset is added.
        Dim dt As New DateTime(1970, 1, 1, 0, 0, 0)
        dt = dt.AddSeconds(Secondsd)
        dt = dt.Add(TimeZone.CurrentTimeZone.GetUtcOffset(dt))
        Return dt
    End Function
End Class
