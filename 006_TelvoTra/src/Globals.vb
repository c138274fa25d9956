Imports System.IO
Imports System.Runtime.InteropServices
Imports TelvoTra.CommonComponents
Imports TelvoTra.Logging

''' <summary>
''' Services the viewer's classes share: the log, the logs folder, the icon library, loading a
''' document file as an image, and the registry key of the viewer's settings.
''' </summary>
Friend Module Globals

    ''' <summary>
    ''' Registry key of the settings MSLogging and MSLoggingCOMThumbOverride. A missing key reads
    ''' as the default 0.
    ''' </summary>
    Friend Const MainRegRoot As String = "HKEY_CURRENT_USER\Software\TelvoTra\ThumbViewer"

    ''' <summary>
    ''' The loader's log: messages go to the file that ThumbViewerCtl.EnableLog opened.
    ''' </summary>
    Friend NotInheritable Class AppLog
        ''' <summary>
        ''' args fill the placeholders of sFormat; without args the text is written as it is.
        ''' </summary>
        Public Shared Sub Write(ByVal nLevel As Integer, ByVal sFormat As String, ByVal ParamArray args() As Object)
            Try
                If args.Length > 0 Then
                    sFormat = String.Format(sFormat, args)
                End If
                LogMe.Debug(nLevel, sFormat)
            Catch
            End Try
        End Sub
    End Class

    Friend NotInheritable Class Logger
        Public Shared Function GetLogFilePath() As String
            Return LogMe.LogFileName
        End Function

        ''' <summary>
        ''' The log file's folder, or the temp folder while no log is open.
        ''' </summary>
        Public Shared Function GetLogsDirectory() As String
            If String.IsNullOrEmpty(LogMe.LogFileName) Then
                Return Path.GetTempPath()
            End If
            Return Path.GetDirectoryName(Path.GetFullPath(LogMe.LogFileName))
        End Function
    End Class

    ''' <summary>
    ''' Icons of the shell: by number from shell32's icon library (1 a document, 4 a folder), by
    ''' name ("\pdf") the icon the shell shows for that extension. Gives Nothing where the shell
    ''' has no such icon or, as under Mono, no shell32 exists.
    ''' </summary>
    Friend NotInheritable Class IconLibrary
        Public Shared Function RecallIcon(ByVal nIndex As Integer, ByVal size As ShellNative.IconSize) As Icon
            Dim large(0) As IntPtr
            Dim small(0) As IntPtr
            Try
                If ShellNative.ExtractIconEx("shell32.dll", nIndex, large, small, 1) > 0 Then
                    Return TakeIcon(If(size = ShellNative.IconSize.Small, small(0), large(0)), If(size = ShellNative.IconSize.Small, large(0), small(0)))
                End If
            Catch ex As Exception When TypeOf ex Is DllNotFoundException OrElse TypeOf ex Is EntryPointNotFoundException
            End Try
            Return Nothing
        End Function

        Public Shared Function RecallIcon(ByVal sName As String, ByVal size As ShellNative.IconSize) As Icon
            ' SHGFI_ICON (&H100) with SHGFI_SMALLICON (1) or SHGFI_LARGEICON (0), and
            ' SHGFI_USEFILEATTRIBUTES (&H10) so that no file of that name needs to exist.
            Dim info As New ShellNative.ShellFileInfo
            Dim nFlags As Integer = &H110 Or If(size = ShellNative.IconSize.Small, 1, 0)
            Try
                ShellNative.SHGetFileInfo("file." & sName.TrimStart("\"c), &H80, info, Marshal.SizeOf(info), nFlags)
                Return TakeIcon(info._iconHandle, IntPtr.Zero)
            Catch ex As Exception When TypeOf ex Is DllNotFoundException OrElse TypeOf ex Is EntryPointNotFoundException
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Copies the icon of hIcon and destroys both native handles.
        ''' </summary>
        Private Shared Function TakeIcon(ByVal hIcon As IntPtr, ByVal hOther As IntPtr) As Icon
            Dim icon As Icon = Nothing
            If hIcon <> IntPtr.Zero Then
                icon = CType(Icon.FromHandle(hIcon).Clone(), Icon)
                ShellNative.DestroyIcon(hIcon)
            End If
            If hOther <> IntPtr.Zero Then
                ShellNative.DestroyIcon(hOther)
            End If
            Return icon
        End Function
    End Class

    ''' <summary>
    ''' A document file drawn as an image of at most size, or Nothing.
    ''' </summary>
    Friend Function LoadImage(ByVal sFileName As String, ByVal size As Size) As Image
        Return ExtractThumbnail(sFileName, size)
    End Function

End Module

Namespace Logging

    ''' <summary>
    ''' The viewer's log file, opened by ThumbViewerCtl.EnableLog. A message is written when its
    ''' level is not above LogLevel; level 0 or no file writes nothing. Errors are swallowed.
    ''' </summary>
    Friend NotInheritable Class LogMe
        Private Shared ReadOnly s_lock As New Object

        Public Shared Property LogFileName As String = String.Empty

        Public Shared Property LogLevel As Integer

        Public Shared Sub Debug(ByVal sMessage As String)
            Debug(1, sMessage)
        End Sub

        ''' <summary>
        ''' The parts are written one after the other on one line.
        ''' </summary>
        Public Shared Sub Debug(ByVal nLevel As Integer, ByVal ParamArray parts() As String)
            If nLevel > LogLevel OrElse String.IsNullOrEmpty(LogFileName) Then
                Return
            End If
            Try
                SyncLock s_lock
                    File.AppendAllText(LogFileName, Now.ToString("yyyy-MM-dd HH:mm:ss") & "  " & String.Concat(parts) & Environment.NewLine)
                End SyncLock
            Catch
            End Try
        End Sub
    End Class

End Namespace

Namespace CommonComponents

    ''' <summary>
    ''' Registration for ActiveX hosts. It runs only when the assembly is registered for COM
    ''' (regasm on Windows), which this build never does, so here it does nothing.
    ''' </summary>
    Friend NotInheritable Class ActiveXRegistration
        Public Shared Sub Register(ByVal t As Type)
        End Sub

        Public Shared Sub Unregister(ByVal t As Type)
        End Sub
    End Class

    Friend Module ThumbnailExtraction
        ''' <summary>
        ''' The file as a thumbnail fitted into size. In place of the Windows shell's extractor,
        ''' which doesn't exist here, image files are read with System.Drawing; any other file
        ''' gives Nothing.
        ''' </summary>
        Friend Function ExtractThumbnail(ByVal sFileName As String, ByVal size As Size) As Image
            Try
                Using bmp As New Bitmap(sFileName)
                    Dim scaler As New GenericScaler()
                    scaler.SetSourceImage(bmp)
                    scaler.ScaleImage(size.Width, size.Height)
                    Return scaler.GetScaledImage()
                End Using
            Catch ex As Exception
                Globals.AppLog.Write(1, "No thumbnail extracted from {0}: {1}", sFileName, ex.Message)
            End Try
            Return Nothing
        End Function
    End Module

End Namespace

''' <summary>
''' Helpers for the control as an ActiveX control and for the renderers.
''' </summary>
Friend NotInheritable Class Utility
    Public Shared Function OleColor(ByVal color As Color) As Integer
        Return ColorTranslator.ToOle(color)
    End Function

    Public Shared Function OleColor(ByVal nOleColor As Integer) As Color
        Return ColorTranslator.FromOle(nOleColor)
    End Function

    ''' <summary>
    ''' Brings the form that holds the control to the front.
    ''' </summary>
    Public Shared Sub ActivateWindow(ByVal ctl As Control)
        Dim frm As Form = ctl.FindForm()
        If frm IsNot Nothing Then
            frm.Activate()
        End If
    End Sub

    Public Shared Sub [AddHandler](ByVal ctl As Control, ByVal handler As EventHandler)
        AddHandler ctl.Leave, handler
    End Sub

    ''' <summary>
    ''' A byte count in the largest unit that keeps it at 1 or more, e.g. 1536 gives "1.5 KB".
    ''' </summary>
    Public Shared Function FormatSize(ByVal nBytes As Long) As String
        Dim units() As String = {"B", "KB", "MB", "GB", "TB"}
        Dim value As Double = nBytes
        Dim i As Integer = 0
        While value >= 1024 AndAlso i < units.Length - 1
            value /= 1024
            i += 1
        End While
        Return String.Format("{0:0.#} {1}", value, units(i))
    End Function
End Class

''' <summary>
''' fuFlags of SendMessageTimeout.
''' </summary>
<Flags()>
Friend Enum SendMessageTimeoutFlags
    SMTO_NORMAL = 0
    SMTO_BLOCK = 1
    SMTO_ABORTIFHUNG = 2
    SMTO_NOTIMEOUTIFNOTHUNG = 8
End Enum

Partial Friend Module ShellNative
    Public Enum IconSize
        Large
        Small
    End Enum
End Module
