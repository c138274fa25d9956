' Gives controls whose font is one of two listed names the system UI font instead, walking a
' control tree recursively. ApplyFonts first calls DetectFontSettings, which picks the font by OS
' version and sets the two shared fields that ApplyFonts then reads. On the Win32Windows platform,
' or below major version 5, no control is changed. A matched control keeps its own size and style
' unless it is regular and sized strictly between 8 and 9 points.
Imports System.Runtime.InteropServices
Imports System.Drawing.Text
Imports System.ComponentModel

Module FontHelper

    ''' <summary>
    ''' Matched by exact, case-sensitive comparison with Font.Name, so controls in any other font
    ''' are left as they are.
    ''' </summary>
    Private ReadOnly fontNames As New List(Of String)(New String() {"DengXian", "SimSun"})
    Private systemFont As Font
    Private useSystemFont As Boolean

    Public Sub DetectFontSettings()
        If Environment.OSVersion.Platform = PlatformID.Win32Windows Then
            useSystemFont = False
            Exit Sub
        End If
        If Environment.OSVersion.Version.Major < 5 Then
            useSystemFont = False
            Exit Sub
        End If
        ' Major version 5 takes SystemFonts.DialogFont; 6 and above take
        ' SystemFonts.MessageBoxFont.
        If Environment.OSVersion.Version.Major < 6 Then
            useSystemFont = True
            systemFont = SystemFonts.DialogFont
        Else
            useSystemFont = True
            systemFont = SystemFonts.MessageBoxFont
        End If
    End Sub

    Public Sub ApplyFonts(ByVal parent As Control)
        DetectFontSettings()
        If Not useSystemFont Then Exit Sub
        For Each child As Control In parent.Controls
            If fontNames.IndexOf(child.Font.Name) > -1 Then
                Dim useDefaultSize As Boolean = True
                Dim isRegular As Boolean = True
                ' useDefaultSize stays True only for sizes strictly between 8 and 9 points, e.g.
                ' 8.25; a 9 or 12 point control keeps its own size in the new font.
                If child.Font.Size <= 8 OrElse child.Font.Size >= 9 Then useDefaultSize = False
                If child.Font.Italic OrElse child.Font.Strikeout OrElse child.Font.Underline OrElse child.Font.Bold Then isRegular = False
                If useDefaultSize AndAlso isRegular Then
                    child.Font = systemFont
                Else
                    Dim style As FontStyle = FontStyle.Regular
                    If Not isRegular Then
                        If child.Font.Italic Then
                            style = style Or FontStyle.Italic
                        End If
                        If child.Font.Strikeout Then
                            style = style Or FontStyle.Strikeout
                        End If
                        If child.Font.Underline Then
                            style = style Or FontStyle.Underline
                        End If
                        If child.Font.Bold Then
                            style = style Or FontStyle.Bold
                        End If
                    End If
                    ' Both sizes are read in points and the Font is built with GraphicsUnit.Point,
                    ' so a control sized in another unit keeps its visual size.
                    Dim fontSize As Single = systemFont.SizeInPoints
                    If Not useDefaultSize Then fontSize = child.Font.SizeInPoints
                    Dim font As New Font(systemFont.Name, fontSize, style, GraphicsUnit.Point)
                    child.Font = font
                End If
            End If
            ' Recursion reaches controls inside containers, and each call runs DetectFontSettings
            ' again before looking at the children.
            If child.HasChildren Then ApplyFonts(child)
        Next
    End Sub
End Module
