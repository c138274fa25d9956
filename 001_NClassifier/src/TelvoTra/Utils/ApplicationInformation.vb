' Exposes the running assembly's version and build time as shared properties that are computed on
' first use and then cached, and joins them into one display string. CompileDate comes from the
' linker timestamp in the assembly file's PE header, which is read once and then reused.
Namespace TelvoTra.Utils
Public Class ApplicationInformation
	''' <summary>
	''' The three cache fields are each filled by their own property on first access and reused
	''' afterwards, and no shown code resets them.
	''' </summary>
	Private Shared m_oExecutingAssembly As System.Reflection.Assembly = Nothing
	Private Shared m_oExecutingAssemblyVersion As System.Version = Nothing
	Private Shared m_dtCompileDate As DateTime? = Nothing

	''' <summary>
	''' Version of the executing assembly followed by its build date.
	''' </summary>
	Public Shared ReadOnly Property VersionInfoText() As String
		Get
			Dim sVersion As String = CStr(ExecutingAssemblyVersion.Major) & "." & CStr(ExecutingAssemblyVersion.Minor) & "." & CStr(ExecutingAssemblyVersion.Build) & "." & CStr(ExecutingAssemblyVersion.Revision)
			sVersion = sVersion & StringTable.dvx(1770400242) & FormatDateTime(CompileDate, DateFormat.GeneralDate)
			Return sVersion
		End Get
	End Property

	Public Shared ReadOnly Property ExecutingAssembly() As System.Reflection.Assembly
		Get
			If m_oExecutingAssembly Is Nothing Then
				m_oExecutingAssembly = System.Reflection.Assembly.GetExecutingAssembly()
			End If
			Return m_oExecutingAssembly
		End Get
	End Property

	Public Shared ReadOnly Property ExecutingAssemblyVersion() As System.Version
		Get
			If m_oExecutingAssemblyVersion Is Nothing Then
				m_oExecutingAssemblyVersion = ExecutingAssembly.GetName().Version
			End If
			Return m_oExecutingAssemblyVersion
		End Get
	End Property

	Public Shared ReadOnly Property CompileDate() As DateTime
		Get
			If Not m_dtCompileDate.HasValue Then
				m_dtCompileDate = RetrieveLinkerTimestamp(ExecutingAssembly.Location)
			End If
			Return m_dtCompileDate.Value
		End Get
	End Property

	' Reads the linker timestamp from the PE header of the file
	Private Shared Function RetrieveLinkerTimestamp(ByVal sFilePath As String) As DateTime
		' In the PE format, offset 60 holds the file position of the PE header, and the linker
		' timestamp sits 8 bytes into that header; only the first 2048 bytes are read, so the
		' header must start within them.
		Dim nPeHeaderOffset As Integer = 60
		Dim nLinkerTimestampOffset As Integer = 8
		Dim b(2047) As Byte
		Dim s As System.IO.FileStream = Nothing
		Try
			s = New System.IO.FileStream(sFilePath, System.IO.FileMode.Open, System.IO.FileAccess.Read)
			s.Read(b, 0, 2048)
		Finally
			If s IsNot Nothing Then
				s.Close()
			End If
		End Try
		Dim dt As New DateTime(1970, 1, 1, 0, 0, 0)
		' The stored value counts seconds from the Unix epoch; the inner ToInt32 finds the header
		' and the outer one reads the timestamp.
		dt = dt.AddSeconds(System.BitConverter.ToInt32(b, System.BitConverter.ToInt32(b, nPeHeaderOffset) + nLinkerTimestampOffset))
		' The full local UTC offset is added, so a +05:30 zone shifts the time
		' by 5 hours and 30 minutes.
		Return dt.Add(System.TimeZone.CurrentTimeZone.GetUtcOffset(dt))
	End Function
End Class
End Namespace
