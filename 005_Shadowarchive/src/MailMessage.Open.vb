Imports System.IO

Partial Public NotInheritable Class MailMessage

    ''' <summary>
    ''' True once the mail library was registered, so mail files can be read.
    ''' </summary>
    Friend Shared Function IsMailSupported() As Boolean
        Return _libraryReady
    End Function

    ''' <summary>
    ''' Reads a mail file: its addresses, subject and plain text, with the receivers of the filter
    ''' taken out of the text; its body goes into a file of its own in the temp folder (named after
    ''' the mail file, with the extension of the body's form), its attachments beside it as parked
    ''' files, and the files the body links are moved to names of their own. False when the library
    ''' is not ready or the file is no mail.
    ''' </summary>
    Private Function khm(ByVal mailFile As String, ByVal filters As List(Of String)) As Boolean
        Reset()
        If Not _libraryReady OrElse Not _library.Open(mailFile) Then
            AppContext.Log.LogMessage(1, "Mail file {0} can't be read", mailFile)
            Return False
        End If
        _subject = _library.Subject
        _sender = _library.SenderAddress
        _displayName = _library.SenderName
        _replyAddress = _library.ReplyAddress
        _messageId = _library.MessageId
        _mimeType = _library.MimeType
        _toAddresses.AddRange(_library.GetRecipients("To"))
        _ccAddresses.AddRange(_library.GetRecipients("Cc"))
        _bccAddresses.AddRange(_library.GetRecipients("Bcc"))
        _plainText = RecFilter(_library.PlainText, filters)
        _bodyType = _library.BodyKind
        _htmlBody = (_bodyType = MVCOM.BodyType.Html)

        Dim folder As String = _source.GetTempFolder()
        _bodyDir = Path.GetFileNameWithoutExtension(mailFile) & "_"
        Dim extension As String = ".txt"
        If _bodyType = MVCOM.BodyType.Html Then
            extension = ".html"
        ElseIf _bodyType = MVCOM.BodyType.Rtf Then
            extension = ".rtf"
        End If
        _filePath = FilePathUtil.GetUniqueFilePath(Path.Combine(folder, _bodyDir & "body" & extension))
        File.WriteAllText(_filePath, _library.Body)
        For Each attachment As String In _library.SaveAttachments(Path.Combine(folder, _bodyDir & "files"))
            _tempFiles.Add(New TempFile(attachment, Path.GetFileName(attachment)))
        Next
        If _htmlBody Then ExtrahiereRF()
        Return True
    End Function

End Class
