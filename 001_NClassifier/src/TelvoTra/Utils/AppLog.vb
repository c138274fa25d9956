Imports System.IO

Namespace TelvoTra.Utils
''' <summary>
''' Provides access to an application logfile. This code can be 
''' used by multiple applications and only needs to be changed here.
''' </summary>
''' <remarks>This class provides logging functionality.</remarks>
Public Class AppLog
	''' <summary>
	''' 3 character prefix that is used for all log entries in the logfile.
	''' </summary>
	Protected m_sPrefix As String

	''' <summary>
	''' Creates an instance of the application log. The application 
	''' can have multiple logfiles.
	''' </summary>
	''' <param name="sPrefix">3 characters prefix used to identify 
	''' the component/module responsible for logging the message.</param>
	''' <param name="sLogfileName">The name of the log file.</param>
	''' <remarks>This constructor assumes a specific location for the logfile
	''' and uses the standard LogLevel setting.</remarks>
	Sub New(ByVal sPrefix As String, Optional ByVal sLogfileName As String = "TelvoTraArchive.log")
		Dim sApplicationPath As String = String.Empty
		Dim sDir As String = String.Empty
		Try
			' If this directory does not exist, the path stays empty and LogMessage will write
			' nothing.
			sDir = AppEnvironment.GetCurrentPath()
			If Directory.Exists(sDir) Then
				sApplicationPath = System.IO.Path.Combine(sDir, sLogfileName)
				' A log larger than 2048 KB (2 MB) is deleted at startup so a new one begins. A
				' failed delete is ignored and logging appends to the old file.
				If File.Exists(sApplicationPath) And (GetFileSize(sApplicationPath) / 1024) > 2048 Then
					Try
						File.Delete(sApplicationPath)
					Catch
					End Try
				End If
			End If
			Me.LogLevel = AppEnvironment.GetLogLevel()
			SetLogFilePath(sApplicationPath)
			Me.SetPrefix(sPrefix)
		Catch exp As Exception
			' Any failure while reading the environment leaves this log disabled: level 0 and an
			' empty path.
			Me.SetPrefix("APP")
			SetLogFilePath(String.Empty)
			Me.LogLevel = 0
		End Try
	End Sub

	''' <summary>
	''' Creates an instance of the application log. The application 
	''' can have multiple logfiles.
	''' </summary>
	''' <param name="sPrefix">3 characters prefix used to identify 
	''' the component/module responsible for logging the message.</param>
	''' <param name="sAppPath">The full path of the log file.</param>
	''' <param name="sLogfileName">The name of the log file.</param>
	''' <param name="nLogLevel">The trace level to be used when writing 
	''' entries (debugging only!).  performance and space may become an issue.</param>
	''' <remarks>This constructor uses specific values for logging.</remarks>
	Sub New(ByVal sPrefix As String, ByVal sAppPath As String, ByVal sLogfileName As String, ByVal nLogLevel As Integer)
		Me.LogLevel = nLogLevel
		SetLogFilePath(CombineRelativePath(sAppPath, sLogfileName))
		Me.SetPrefix(sPrefix)
	End Sub

	Sub New()
		Me.New(StringTable.dvx(1770401584), "TelvoTraArchive.log")
	End Sub

	' Based on the log level defined in the config file determine if 
	' we actually log the message
	''' <summary>
	''' Writes a message to the logfile.
	''' </summary>
	''' <param name="nLevel">The log level: 0(disabled) to 3(extra verbose).
	''' </param>
	''' <param name="sExpression">The message that is to be written to the logfile.</param>
	''' <param name="args">The parameters to be inserted into the placeholders in 
	''' <c>sExpression</c>.</param>
	Public Sub LogMessage(ByVal nLevel As Integer, ByVal sExpression As String, ByVal ParamArray args() As Object)
		Dim sInputMsg As String = String.Empty
		' ASSUMPTIONS: we are the only application writing to this logfile
		Dim sw As StreamWriter = Nothing
		Dim sLine As String = String.Empty
		' Every error while formatting or writing is swallowed, so logging never throws into the
		' caller.
		Try
			' "%n" in the expression stands for a line break. String.Format runs only when
			' arguments are given, so braces in a message without arguments are written as they
			' are.
			sInputMsg = sExpression.Replace("%n", Environment.NewLine)
			If args.Length > 0 Then
				sInputMsg = String.Format(sInputMsg, args)
			End If
			' A message is written only when its level is not above LogLevel and a path is set.
			If (Me.LogLevel >= nLevel) And (GetLogFilePath().Length > 0) Then
				sw = New StreamWriter(GetLogFilePath(), True)

				sLine = m_sPrefix + ": " + (Now.ToString("dd/MM/yyyy") + " @ " + Now.ToString("HH:mm:ss") + "  ")
				' Continuation lines get the same prefix and timestamp, so every line of a
				' multi-line message can be traced to its module.
				sInputMsg = sInputMsg.Replace(Environment.NewLine, Environment.NewLine + sLine)
				sw.WriteLine(sLine + sInputMsg)
				sw.Flush()
				sw.Close()
			End If
		Catch exp As Exception
		Finally
			If sw IsNot Nothing Then
				Try
					sw.Close()
				Catch
				End Try
			End If
		End Try
	End Sub

	''' <summary>
	''' (Path and) name of the file containing the application log.
	''' </summary>
	''' <remarks>Use <c>System.IO.FileInfo</c> to obtain information about 
	''' the logfile.</remarks>
	Friend Function GetLogFilePath() As String
		Return m_sLogFilename
	End Function

	''' <summary>
	''' Sets the (path and) name of the file containing the application log.
	''' </summary>
	''' <param name="value">The value MUST include the full path.</param>
	Friend Sub SetLogFilePath(ByVal value As String)
		m_sLogFilename = value
	End Sub

	''' <summary>
	''' <p>The level to be used for tracing.  In specific cases it can be 
	''' increased to collect more data about a problem.  The levels are:</p>
	''' <list type="ul">
	''' <item>0 - no logging will take place.</item>
	''' <item>1 - only important messages will be logged.</item>
	''' <item>2 - normal level - only used by this application.</item>
	''' <item>3 - extra verbose logging</item>
	''' </list>
	''' </summary>
	Public Property LogLevel() As Integer

	''' <summary>
	''' 3 character prefix that is used for all log entries in the logfile.
	''' </summary>
	Friend Function GetPrefix() As String
		Return m_sPrefix
	End Function

	''' <summary>
	''' Sets the 3 character prefix that is used for all log entries in the logfile.
	''' </summary>
	''' <param name="value">The value is converted to upper case and padded 
	''' or cut to 3 characters.</param>
	Friend Sub SetPrefix(ByVal value As String)
		Try
			' Padding before cutting always yields exactly 3 characters: "ab" becomes "AB " and
			' "module" becomes "MOD". A null value ends up as an ApplicationException.
			m_sPrefix = (value.ToUpper + "   ").Substring(0, 3)
		Catch exp As Exception
			Throw New ApplicationException("Invalid prefix used for logging.")
		End Try
	End Sub

	Private m_sLogFilename As String

	''' <summary>
	''' Checks the environment and returns the correct path to the logfile.
	''' </summary>
	''' <param name="sAppPath">The current path for the logfile.</param>
	''' <returns>The full path of the logfile, or its name alone when no 
	''' logging directory is available.</returns>
	Friend Shared Function ResolveLogFile(ByVal sAppPath As String) As String
		Dim bIsService As Boolean
		Dim nLogLevel As Integer
		Dim sFullPath As String = "TelvoTraArchive.log"

		' The service or client level decides whether a full path is built. With level 0 only the
		' bare file name is returned.
		If AppEnvironment.GetApplicationType().Equals("SERVICE") Then
			bIsService = True
			nLogLevel = AppEnvironment.GetServiceLogLevel()
		Else
			nLogLevel = AppEnvironment.GetClientLogLevel()
		End If
		If nLogLevel > 0 Then
			Dim s As Integer = AppEnvironment.GetLogLevel()
			Dim sApplicationPath As String = AppEnvironment.GetCurrentPath()
			If Directory.Exists(sApplicationPath) Then
				sFullPath = System.IO.Path.Combine(sApplicationPath, "TelvoTraArchive.log")
			End If
		End If
		Return sFullPath

	End Function

	Friend Shared Function CombineRelativePath(ByVal sPath As String, _
			ByVal sFile As String) As String
		Dim ReturnValue As String
		' remove extra directory separator if sFile begins with one too
		While sFile.StartsWith(System.IO.Path.DirectorySeparatorChar)
			sFile = sFile.Substring(1)
		End While
		' disallow rooted paths
		If System.IO.Path.IsPathRooted(sFile) Then
			Throw New ArgumentException("Cannot determine path based on relative path: " & sFile)
		End If
		' combine paths sPath and sFile
		ReturnValue = System.IO.Path.Combine(sPath, sFile)
		Return ReturnValue
	End Function

	Private Shared Function GetFileSize(ByVal sFileName As String) As Long
		Dim fInfo As FileInfo
		Try
			fInfo = New FileInfo(sFileName)
			Dim fl As Long
			fl = fInfo.Length
			Return fl
		Catch ex As Exception
			' Any error, including a missing file, counts as size 0, so the size check never
			' deletes in that case.
			Return 0
		End Try
	End Function
End Class
End Namespace
