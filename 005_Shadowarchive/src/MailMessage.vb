' Holds one mail's header data and the path of its body file, and sets up one MVCOM.Library shared
' by every instance when an instance is constructed. Linked files referenced inside tags of the
' body are moved next to the body under numbered names; the body text is rewritten to match, and
' each new name is recorded with its character offset as a LinkedImage. ReplaceLinkedImage later
' splices new text in at a recorded offset and shifts the offsets of later links so they stay
' valid. Reset deletes the body file and the parked files, then clears the per-mail state so the
' instance can be reused. ExtrahiereRF and ReadFileText read _filePath, so it must be set first.
Imports System.IO
Imports System.Text.RegularExpressions

''' <summary>
''' Hält die Daten einer Mail und verwaltet die im Body verlinkten Dateien.
''' </summary>
Partial Public NotInheritable Class MailMessage

    ' Objekt zum Konvertieren der Inhalte
    Private Shared _library As MVCOM.Library
    ' Merkt sich ob die Bibliothek bereits registriert wurde
    Private Shared _libraryReady As Boolean
    ' Body als HTML
    Private _htmlBody As Boolean
    ' Betreff der Mail
    Private _subject As String
    ' Datei in der der Body abgelegt ist
    Private _filePath As String
    ' Art des Bodys
    Private _bodyType As MVCOM.BodyType
    ' Präfix für die extrahierten Bodydateien
    Private _bodyDir As String
    ' Liste der geparkten Dateien
    Private _tempFiles As New List(Of TempFile)
    ' Liste der verlinkten Dateien im Body
    Private _linkedImages As New List(Of LinkedImage)
    ' Text Inhalt der Mail
    Private _plainText As String
    ' Liste aller Empfänger
    Private _toAddresses As New List(Of String)
    ' Liste aller CC-Empfänger
    Private _ccAddresses As New List(Of String)
    ' Liste aller BCC-Empfänger
    Private _bccAddresses As New List(Of String)
    ' Vesender
    Private _sender As String
    ' Antwortadresse
    Private _replyAddress As String
    ' Message Id
    Private _messageId As String
    ' Anzeigename
    Private _displayName As String
    ' Mime Typ
    Private _mimeType As String
    ' Quelle der Mail
    Private _source As AdapterSource
    ' Bibliothek wurde neu angelegt
    Private _forceNew As Boolean
    ' Objekt ist initialisiert
    Private _initialized As Boolean

#Region "Konstruktoren, etc"

    Friend Sub New(source As AdapterSource)
        Me.New(source, False)
    End Sub

    ''' <summary>
    ''' The shared library is registered before any field is set. _initialized still becomes True if
    ''' registration failed, because LizenzAngeben catches and logs every exception.
    ''' </summary>
    Friend Sub New(source As AdapterSource, forceNew As Boolean)
        LizenzAngeben(StringTable.GetString(1423580246), forceNew)
        _source = source
        _subject = String.Empty
        _initialized = True
    End Sub

    ''' <summary>
    ''' Konstruiert die Klasse und öffnet die übergebene Datei.
    ''' </summary>
    Friend Sub New(source As AdapterSource, path As String)
        Me.New(source, path, False)
    End Sub

    ''' <summary>
    ''' Konstruiert die Klasse und öffnet die übergebene Datei.
    ''' </summary>
    Friend Sub New(source As AdapterSource, path As String, forceNew As Boolean)
        ' Open's Boolean result is discarded, so callers of this constructor cannot tell whether
        ' opening failed.
        Me.New(source, forceNew)
        Open(path)
    End Sub

    ''' <summary>
    ''' Registriert die Lizenz der Bibliothek
    ''' </summary>
    Private Sub LizenzAngeben(ByVal Lizenz As String, bl As Boolean)
        Try
            ' _library and _libraryReady are Shared, so a forced rebuild by one instance replaces
            ' the library for all instances. Without forcing, later constructions reuse the
            ' existing object.
            If bl Or Not _libraryReady Or _library Is Nothing Then
                _library = New MVCOM.LibraryClass()
                AppContext.Log.LogMessage(2, StringTable.GetString(1423580355), _library.Version)
                ' A library log is started only when the log level is above 2 and a log file is
                ' configured. Its path is derived from the application's log file path by string
                ' replacement.
                If AppContext.Log.LogLevel > 2 And AppContext.Log.LogFile.Length > 0 Then
                    Dim Path As String = AppContext.Log.LogFile.Replace(StringTable.GetString(1423580334), StringTable.GetString(1423580325))
                    AppContext.Log.LogMessage(3, StringTable.GetString(1423580298), Path)
                    _library.LogStart(Path)
                End If
                _library.SetLicenseInfo(StringTable.GetString(1423679464), Lizenz)
                _library.UseMAPIIfPossible = False

                ' The ready flag is set only after every setup step succeeded. If an exception
                ' occurs earlier, _libraryReady keeps its old value, and a later construction
                ' retries when that value was False.
                _libraryReady = True
                _forceNew = bl
            End If
        Catch ex As Exception
            AppContext.Log.LogMessage(1, StringTable.GetString(1423580284), ex)
        End Try
    End Sub
#End Region

#Region "ErweiterteEigenschaften"

    ''' <summary>Gibt den Betreff zurück</summary>
    Public Function GetSubject() As String
        Return _subject
    End Function

    ''' <summary>Setzt den Betreff</summary>
    Public Sub SetSubject(value As String)
        _subject = value
    End Sub

    Friend Function IsInitialized() As Boolean
        Return _initialized
    End Function

    Friend Sub SetInitialized(value As Boolean)
        _initialized = value
    End Sub

    Public Function GetHtmlBody() As Boolean
        Return _htmlBody
    End Function

    Public Sub SetHtmlBody(value As Boolean)
        _htmlBody = value
    End Sub

    ''' <summary>Gibt den textuellen Inhalt der E-Mail zurück</summary>
    Public Function GetPlainText() As String
        ' Returns Nothing until the text is assigned, because _plainText has no initial value;
        ' after Reset it is an empty string.
        Dim tmp As String = _plainText
        Return tmp
    End Function

    ''' <summary>
    ''' Returns the live list rather than a copy. Changes made by the caller alter this message's
    ''' recipients, and Reset clears the same list object.
    ''' </summary>
    Public Function GetToAddresses() As List(Of String)
        Return _toAddresses
    End Function

    Public Function GetCcAddresses() As List(Of String)
        Return _ccAddresses
    End Function

    Public Function GetBccAddresses() As List(Of String)
        Return _bccAddresses
    End Function

    Public Function GetSender() As String
        Return _sender
    End Function

    Public Function GetDisplayName() As String
        Return _displayName
    End Function

    Public Function GetMimeType() As String
        Return _mimeType
    End Function

    Public Function GetReplyAddress() As String
        Return _replyAddress
    End Function

    Public Function GetMessageId() As String
        Return _messageId
    End Function

    ''' <summary>Gibt den Pfad der Bodydatei zurück</summary>
    Public Function GetFilePath() As String
        Return _filePath
    End Function

    Public Function GetBodyType() As MVCOM.BodyType
        Return _bodyType
    End Function

    ''' <summary>Liest den Inhalt der Bodydatei</summary>
    Public Function ReadFileText() As String
        Dim tmp As String = String.Empty
        Try
            ' On any read error the failure is logged and an empty string is returned, so an
            ' unreadable file and an empty body look the same to the caller.
            tmp = File.ReadAllText(_filePath)
        Catch ex As Exception
            AppContext.Log.LogMessage(1, StringTable.GetString(1423597703), ex.ToString())
        End Try
        Return tmp
    End Function

    Public Function GetTempFiles() As List(Of TempFile)
        Return _tempFiles
    End Function

    Public Function GetLinkedImages() As List(Of LinkedImage)
        Return _linkedImages
    End Function

#End Region

    ''' <summary>
    ''' Schmeisst alle Receiver des Filters aus dem Text
    ''' </summary>
    ''' <param name="subject">zu filternder Text</param>
    ''' <param name="fltr">Receiver Ausschluss</param>
    Private Function RecFilter(subject As String, fltr As List(Of String)) As String
        Dim tmp As String = subject
        For Each figl As String In fltr
            ' Each filter entry is normalised by a regex replacement and trimmed. Entries that end
            ' up with one character or fewer are skipped, so they never become a pattern.
            figl = Regex.Replace(figl, StringTable.GetString(1423597660),
                            StringTable.GetString(1423652405)).Trim()
            If figl.Length > 1 Then
                Dim pattern As String = StringTable.GetString(1423597644) & figl & StringTable.GetString(1423597636)
                Dim replacement As String = StringTable.GetString(1423597610)
                tmp = Regex.Replace(tmp, pattern, replacement, RegexOptions.IgnoreCase)
            End If
        Next
        Return tmp
    End Function


#Region "Erweiterte Funktionen"

    ''' <summary>
    ''' Ersetzt den Namen einer verlinkten Datei in der Bodydatei
    ''' </summary>
    ''' <param name="name">Verlinkte Datei</param>
    ''' <param name="text">Neuer Name</param>
    Friend Function ReplaceLinkedImage(name As LinkedImage, text As String) As Boolean
        ' Re-reads the body from disk and replaces exactly Name.Length characters starting at
        ' Position. This requires Position to match the current file content.
        Try
            Dim infile As String = File.ReadAllText(_filePath)
            If infile.Length > name.Position Then
                Dim file2 As String = infile.Substring(0, name.Position) & text & infile.Substring(name.Position + name.Name.Length)
                File.WriteAllText(_filePath, file2)
                ' Example: Position 10, a name of 8 characters and a replacement of 12 characters
                ' give a delta of 4, so a link at 30 moves to 34. Links at or before 10, including
                ' the replaced link itself, keep their positions.
                Dim nu As Integer = text.Length - name.Name.Length
                For Each rz As LinkedImage In _linkedImages
                    If rz.Position > name.Position Then
                        rz.Position += nu
                    End If
                Next
                Return True
            Else
                AppContext.Log.LogMessage(1, StringTable.GetString(1423581172), name.Position)
            End If
        Catch ex As Exception
            AppContext.Log.LogMessage(1, StringTable.GetString(1423581142), name.Position, name.Name, ex.ToString())
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Looks backward from pst, not counting pst itself, for the nearest '&lt;' or '&gt;'. A '&lt;'
    ''' means the position lies inside a tag, and a '&gt;' means it lies outside. Only when neither
    ''' is found before index 0 does it scan forward from the start; there, a '&gt;' reached before
    ''' any '&lt;' counts as inside. Example: in "&lt;img src=x&gt;", a position at x finds '&lt;'
    ''' going backward and returns True.
    ''' </summary>
    Private Function InTag(linf As String, pst As Integer) As Boolean
        Dim ia As Boolean = False
        Dim iaa As Boolean = False
        While pst > 0 And Not (ia Or iaa)
            pst -= 1
            ia = linf(pst).Equals("<"c)
            iaa = linf(pst).Equals(">"c)
        End While
        If ia Then Return True
        If iaa Then Return False
        While pst < linf.Length - 1 And Not (ia Or iaa)
            pst += 1
            ia = linf(pst).Equals("<"c)
            iaa = linf(pst).Equals(">"c)
        End While
        If iaa Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Prüft ob eine Datei im Ordner der Bodydatei oder darunter liegt
    ''' </summary>
    Private Shared Function LiegtImOrdner(basis As String, ziel As String) As Boolean
        Try
            Dim root As String = If(String.IsNullOrEmpty(basis), Directory.GetCurrentDirectory(), Path.GetFullPath(basis))
            ' The separator is appended so that a folder such as "a\b" does not match "a\bc\file".
            ' The comparison ignores case, and any path error makes the result False.
            root = root.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
            Dim full As String = Path.GetFullPath(ziel)
            Return full.StartsWith(root, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds _linkedImages on each call. Stored positions refer to the rewritten text that is
    ''' written back at the end, which is the form ReplaceLinkedImage expects.
    ''' </summary>
    Private Sub ExtrahiereRF()
        Dim pos As Integer = 0
        Dim pth As String = Path.GetDirectoryName(_filePath)
        Dim infile As String = File.ReadAllText(_filePath)
        _linkedImages.Clear()
        While pos <> -1 AndAlso pos < infile.Length
            pos = infile.IndexOf(StringTable.GetString(1423581056), pos, StringComparison.InvariantCultureIgnoreCase)
            Dim fnd As Integer = pos

            If pos > 0 Then
                ' Moves pos onto the opening quote of the attribute value. If the match follows a
                ' slash or backslash, the quote is searched backward instead; when none is found
                ' pos becomes -1, which ends the whole scan.
                If infile(pos - 1).Equals(""""c) Then
                    pos -= 1
                ElseIf infile(pos - 1).Equals("/"c) _
                  OrElse infile(pos - 1).Equals("\"c) Then
                    pos = infile.LastIndexOf(""""c, pos, pos - 1)
                End If
            End If
            ' findet alle Links die innerhalb eines Tags stehen
            If pos >= 0 AndAlso InTag(infile, pos) Then
                Dim posrr As Integer = pos + 1
                ' posrr is the first character after the quote, and the path text runs from there
                ' up to the next end delimiter. When no delimiter is found pos becomes -1 and the
                ' scan stops.
                pos = infile.IndexOf(StringTable.GetString(1423597146), posrr)
                If pos > 0 Then
                    Dim tmp As String = infile.Substring(posrr, pos - posrr)
                    Dim psrt As String
                    If Path.IsPathRooted(tmp) Then
                        psrt = tmp
                    Else : psrt = Path.Combine(pth, tmp)
                    End If
                    Dim dtyp As String = Path.GetExtension(psrt)
                    ' A link is taken only if the file exists and lies in the body's folder or
                    ' below it. Other references are left unchanged in the text.
                    If File.Exists(psrt) AndAlso LiegtImOrdner(pth, psrt) Then
                        ' Numbering uses the current count, so links receive 0, 1, 2 in the order
                        ' they are found.
                        Dim fl2 As String = _bodyDir & String.Format(StringTable.GetString(1423581040), _linkedImages.Count) & dtyp
                        Dim ze As String = FilePathUtil.GetUniqueFilePath(Path.Combine(pth, fl2))
                        ' Keeps the folder part of the relative name written into the body, but
                        ' takes the file name chosen by FilePathUtil.GetUniqueFilePath. This keeps
                        ' the reference in the body pointing at the moved file.
                        fl2 = fl2.Substring(0, fl2.Length - Path.GetFileName(fl2).Length) & Path.GetFileName(ze)
                        Dim als As String = infile.Substring(0, posrr)
                        als &= fl2
                        als &= infile.Substring(posrr + tmp.Length)


                        infile = als
                        File.Move(psrt, ze)
                        _linkedImages.Add(New LinkedImage(Me, fl2, ze, posrr))
                        ' Scanning continues behind the inserted name, so the new name itself is
                        ' not matched again.
                        pos = posrr + fl2.Length
                    End If
                    pos += 1
                End If
            ElseIf pos <> -1 Then
                ' Outside a tag, scanning resumes one character past the original match, which
                ' discards the quote adjustment made above.
                pos = fnd + 1
            End If
        End While
        ' The body is rewritten only when at least one link was moved; otherwise infile is
        ' unchanged and the file is left as it was.
        If _linkedImages.Count > 0 Then File.WriteAllText(_filePath, infile)

    End Sub


    ''' <summary>
    ''' Löscht alle Daten die Bodymäßig vorhanden sind aus dem Temporären Ordner
    ''' Das richtige Löschen wird der Archivsoftware überlassen
    ''' </summary>
    Friend Sub Reset()
        ' Deletion goes through FilePathUtil.TryDeleteFile for the body file and each parked file.
        ' The linked image list, the subject and the header fields other than the sender keep
        ' their values.
        FilePathUtil.TryDeleteFile(_filePath)

        _filePath = String.Empty
        _bodyDir = String.Empty

        For Each rz As TempFile In _tempFiles
            FilePathUtil.TryDeleteFile(rz.CurrentPath)
        Next
        _tempFiles.Clear()

        _plainText = String.Empty

        _toAddresses.Clear()
        _ccAddresses.Clear()
        _bccAddresses.Clear()
        _sender = String.Empty
    End Sub

#End Region


    Friend Function Open(path As String) As Boolean
        ' Starts from an empty list and returns khm's result unchanged.
        Return khm(path, New List(Of String)())
    End Function

End Class
