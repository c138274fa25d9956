Imports System.Reflection
Imports System.IO

Public NotInheritable Class AssemblyInfo

    ' AssemblyInfo holds all the data that we want to get out of the application

    Private Shared s_assembly As Assembly = Nothing
    Private Shared s_version As System.Version = Nothing
    Private Shared s_buildDateTime As Nullable(Of DateTime) = Nothing

    ' current assembly version
    Public Shared Function GetVersionString() As String
        Dim info As String = GetVersion.Major & "." & GetVersion.Minor & "." & GetVersion.Build & "." & GetVersion.Revision

        info = info & " built on " & FormatDateTime(GetBuildTime, DateFormat.GeneralDate)

        Return info
    End Function

    ' current assembly
    Public Shared Function GetAssembly() As Assembly
        If s_assembly Is Nothing Then
            s_assembly = Assembly.GetExecutingAssembly()
        End If
        Return s_assembly
    End Function

    ' current version
    Public Shared Function GetVersion() As System.Version
        If s_version Is Nothing Then
            s_version = GetAssembly.GetName().Version
        End If
        Return s_version
    End Function

    ' build (compilation) time of current assembly
    Public Shared Function GetBuildTime() As DateTime

        If Not s_buildDateTime.HasValue Then
            s_buildDateTime = RetrieveLinkerTimestamp(GetAssembly.Location)
        End If
        Return CDate(s_buildDateTime)

    End Function

    Private Shared Function RetrieveLinkerTimestamp(ByVal filePath As String) As DateTime
        Dim c_PeHeaderOffset As Integer = 60
        Dim c_LinkerTimestampOffset As Integer = 8
        Dim b(2047) As Byte
        Dim s As FileStream = Nothing

        Try
            s = New FileStream(filePath, FileMode.Open, FileAccess.Read)
            s.Read(b, 0, 2048)
        Finally
            If Not (s Is Nothing) Then
                s.Close()
            End If
        End Try

        Dim dt As DateTime = New DateTime(1970, 1, 1, 0, 0, 0)
        dt = dt.AddSeconds(BitConverter.ToInt32(b, BitConverter.ToInt32(b, c_PeHeaderOffset) + c_LinkerTimestampOffset))
        dt = dt.Add(TimeZone.CurrentTimeZone.GetUtcOffset(dt))
        Return dt
    End Function

End Class
