Imports System.Drawing

Namespace Utils
    ''' <summary>
    ''' IconExtraction<br/>
    ''' Contains all methods and function related to icons
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Class IconExtraction


        ''' <summary>
        ''' Callers destroy the icon handle right after this returns, so the icon is rendered to PNG
        ''' bytes in memory first. The MemoryStream stays open because an Image built by
        ''' Image.FromStream needs its stream for the image's lifetime.
        ''' </summary>
        Private Shared Function IconHandleToImage(ByVal hIcon As IntPtr) As Image
            Dim ms As New System.IO.MemoryStream
            Dim fIconH As System.Drawing.Icon
            Dim fIcon As System.Drawing.Icon

            fIconH = System.Drawing.Icon.FromHandle(hIcon)
            fIcon = DirectCast(fIconH.Clone, Icon)
            Using bmp As Bitmap = fIcon.ToBitmap
                bmp.Save(ms, System.Drawing.Imaging.ImageFormat.Png)
            End Using
            fIcon.Dispose()
            Return System.Drawing.Image.FromStream(ms)
        End Function

        ''' <summary>
        ''' Retrieves shell Icon
        ''' </summary>
        ''' <param name="nIconIndex">Shell Image Index</param>
        ''' <param name="iconType">Large or Small</param>
        ''' <returns>An instance of System.Drawing.Image</returns>
        Public Shared Function GetShellIcon(ByVal nIconIndex As Integer, ByVal iconType As API.IconTypes) As Image
            ' A non-negative nIconIndex is a zero-based position among the library's icons.
            Return ExtractIconFromFile("Shell32.dll", nIconIndex, iconType)
        End Function

        ''' <summary>
        ''' Extract an icon from file
        ''' </summary>
        Public Shared Function ExtractIconFromFile(ByVal sFileName As String, ByVal nIconIndex As Integer, ByVal iconType As API.IconTypes) As Image
            ' The one-element handle array receives at most one icon; only the array for the
            ' requested size is passed, and the other is Nothing.
            Dim nIcons As Integer = 0
            Dim hIconEx(0) As IntPtr
            Dim img As Image = Nothing

            hIconEx(0) = IntPtr.Zero

            Try
                ' An iconType other than Large or Small leaves nIcons at 0, so Nothing is
                ' returned.
                Select Case iconType
                    Case API.IconTypes.Large
                        nIcons = API.ExtractIconEx(sFileName, nIconIndex, hIconEx, Nothing, 1)
                    Case API.IconTypes.Small
                        nIcons = API.ExtractIconEx(sFileName, nIconIndex, Nothing, hIconEx, 1)
                End Select

                If nIcons = 1 AndAlso hIconEx(0).Equals(IntPtr.Zero) = False Then
                    img = IconHandleToImage(hIconEx(0))
                End If

            Catch ex As Exception
                Throw New ApplicationException("Unable to extract icon", ex)
            Finally
                ' Runs on every path, after IconHandleToImage has copied the pixels, so the
                ' extracted handle is never left alive.
                If hIconEx(0).Equals(IntPtr.Zero) = False Then
                    API.DestroyIcon(hIconEx(0))
                End If
            End Try

            ' Nothing when the file has no icon at that index.
            Return img
        End Function


        ''' <summary>
        ''' Retrieves image of the associated application icon.
        ''' </summary>
        ''' <param name="sFileName">Path that specifies the name of a single file.</param>
        ''' <param name="bTryRegistryAssociation">Specifies, whether extraction of association via system registry will be tryed firstly.</param>
        ''' <returns>Image of file association.</returns>
        ''' <remarks>If both mothods fail, system icon with index 0 from the shell32.dll returned</remarks>
        Public Shared Function GetAssociatedIcon(ByVal sFileName As String, _
                                                        ByVal bTryRegistryAssociation As Boolean, _
                                                        ByVal iconType As API.IconTypes) As System.Drawing.Image
            ' Tries three sources in turn: the registry DefaultIcon entry, then SHGetFileInfo,
            ' then icon 0 of Shell32.dll. A file that does not exist skips straight to the last
            ' one.
            Dim img As System.Drawing.Image = Nothing

            If IO.File.Exists(sFileName) Then
                Dim sExtension As String = IO.Path.GetExtension(sFileName)

                If bTryRegistryAssociation Then
                    Try
                        Dim sAssociation As String
                        Dim sImageLocation As String
                        Dim nIconIndex As Integer = 0
                        Dim nFindIndex As Integer

                        ' The extension's default value names a file class, and that class's
                        ' DefaultIcon default value holds the icon location. When a key is absent,
                        ' Registry.GetValue returns Nothing, and the ToString call then throws;
                        ' the outer Catch swallows this and leaves img Nothing for the next
                        ' source.
                        sAssociation = Microsoft.Win32.Registry.GetValue("HKEY_CLASSES_ROOT\" & sExtension, String.Empty, String.Empty).ToString()
                        If sAssociation.Length > 0 Then
                            sAssociation = Microsoft.Win32.Registry.GetValue("HKEY_CLASSES_ROOT\" & sAssociation & "\DefaultIcon", String.Empty, String.Empty).ToString()
                            If sAssociation.Length > 0 Then
                                'get icon location (file and index):
                                sImageLocation = sAssociation
                                nIconIndex = 0
                                Try
                                    ' Splits at the last comma, so "C:\App\app.exe",2 gives index
                                    ' 2 and the path with its quotes trimmed. When the part after
                                    ' the comma is not numeric, Convert throws before
                                    ' sImageLocation is reassigned, so the whole string is kept as
                                    ' the path and the index stays 0.
                                    nFindIndex = sAssociation.LastIndexOf(","c)
                                    If nFindIndex >= 0 Then
                                        nIconIndex = Convert.ToInt32(sAssociation.Substring(nFindIndex + 1, sAssociation.Length - nFindIndex - 1).Trim())
                                        sImageLocation = TextHelper.TrimQuotes(sAssociation.Substring(0, nFindIndex))
                                    End If

                                Catch
                                End Try

                                'get icon from location via ExtractIcon:
                                If IO.File.Exists(sImageLocation) Then
                                    Dim hIcon(0) As IntPtr
                                    Dim nIcons As Integer = 0

                                    hIcon(0) = System.IntPtr.Zero
                                    ' Any type other than Small is extracted as large here, unlike
                                    ' ExtractIconFromFile, which only handles Large and Small.
                                    If iconType = API.IconTypes.Small Then
                                        nIcons = API.ExtractIconEx(sImageLocation, nIconIndex, Nothing, hIcon, 1)
                                    Else
                                        nIcons = API.ExtractIconEx(sImageLocation, nIconIndex, hIcon, Nothing, 1)
                                    End If

                                    If nIcons = 1 AndAlso hIcon(0).Equals(System.IntPtr.Zero) = False Then
                                        Try
                                            img = IconHandleToImage(hIcon(0))
                                        Finally
                                            API.DestroyIcon(hIcon(0))
                                        End Try
                                    End If
                                End If
                            End If
                        End If

                    Catch ex As Exception
                    End Try
                End If

                ' Reached when registry lookup was skipped or produced no icon.
                If img Is Nothing Then
                    'second chance - to retrieve association use standard WinAPI SHGetFileInfo:
                    Dim sfi As API.SHFILEINFO

                    ' Filled to 260 and 80 characters, the fixed lengths of the SHFILEINFO
                    ' display-name and type-name buffers.
                    sfi.szDisplayName = New String(CChar(vbNullChar), 260)
                    sfi.szTypeName = New String(CChar(vbNullChar), 80)
                    Dim hImg As IntPtr
                    If iconType = API.IconTypes.Small Then
                        hImg = API.SHGetFileInfo(sFileName, 0, sfi, Runtime.InteropServices.Marshal.SizeOf(sfi), 257)
                    Else
                        hImg = API.SHGetFileInfo(sFileName, 0, sfi, Runtime.InteropServices.Marshal.SizeOf(sfi), 256)
                    End If

                    ' The icon is read from sfi.hIcon, and that handle is destroyed once its
                    ' pixels are copied.
                    If (Not sfi.hIcon.Equals(System.IntPtr.Zero)) Then
                        img = IconHandleToImage(sfi.hIcon)
                        API.DestroyIcon(sfi.hIcon)
                    End If
                End If
            End If

            ' Also covers files that do not exist. Any exception from ExtractIconFromFile
            ' propagates, and Nothing can still be returned if Shell32.dll yields no icon.
            If img Is Nothing Then
                img = ExtractIconFromFile("Shell32.dll", 0, iconType)
            End If

            Return img
        End Function

        ''' <summary>
        ''' Get the icon count of the file
        ''' </summary>
        ''' <param name="sFileName"> File that may contains many icons </param>
        ''' <returns>  Integer that cointain the icon number  </returns>
        Public Shared Function GetIconCount(ByVal sFileName As String) As Integer
            ' With index -1 and both handle arrays Nothing, ExtractIconEx returns the total icon
            ' count instead of extracting. A missing file returns 0 without the call.
            Dim nIcons As Integer = 0

            Try
                If IO.File.Exists(sFileName) Then
                    nIcons = API.ExtractIconEx(sFileName, -1, Nothing, Nothing, 0)
                End If
            Catch ex As Exception
                Throw New ApplicationException("Unable to retrieve icon count", ex)
            End Try

            Return nIcons
        End Function

    End Class
End Namespace
