' Stand-in for the mail library of the outside COM mail component (MVCOM), which 005's MailMessage
' opens mail files with. The component is not in the repository. This stand-in reads the files
' with the served package MsgReader: Outlook messages (.msg) and MIME messages (.eml and any other
' file): subject, sender, reply address, recipients, message id, the body as HTML, RTF or text, and
' the attachments. The component's licence registration and its logging have nothing to unlock or
' write here: they are kept and left without effect.

Namespace MVCOM

    ''' <summary>
    ''' The form of a message's body.
    ''' </summary>
    Public Enum BodyType
        Text
        Html
        Rtf
    End Enum

    Public Interface Library
        ReadOnly Property Version() As String
        Sub LogStart(ByVal path As String)
        Sub SetLicenseInfo(ByVal user As String, ByVal key As String)
        Property UseMAPIIfPossible() As Boolean
        Function Open(ByVal fileName As String) As Boolean
        ReadOnly Property Subject() As String
        ReadOnly Property SenderAddress() As String
        ReadOnly Property SenderName() As String
        ReadOnly Property ReplyAddress() As String
        ReadOnly Property MessageId() As String
        ReadOnly Property MimeType() As String
        ReadOnly Property Body() As String
        ReadOnly Property BodyKind() As BodyType
        ReadOnly Property PlainText() As String
        Function GetRecipients(ByVal kind As String) As List(Of String)
        Function SaveAttachments(ByVal folder As String) As List(Of String)
    End Interface

    Public Class LibraryClass
        Implements Library

        Private m_logPath As String = String.Empty
        Private m_useMapi As Boolean
        Private m_subject, m_senderAddress, m_senderName, m_replyAddress, m_messageId, m_mimeType, m_body, m_plainText As String
        Private m_bodyKind As BodyType
        Private m_recipients As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)
        Private m_attachments As New List(Of KeyValuePair(Of String, Byte()))

        Public ReadOnly Property Version() As String Implements Library.Version
            Get
                Return GetType(MsgReader.Reader).Assembly.GetName().Version.ToString()
            End Get
        End Property

        Public Sub LogStart(ByVal path As String) Implements Library.LogStart
            m_logPath = path
        End Sub

        Public Sub SetLicenseInfo(ByVal user As String, ByVal key As String) Implements Library.SetLicenseInfo
        End Sub

        Public Property UseMAPIIfPossible() As Boolean Implements Library.UseMAPIIfPossible
            Get
                Return m_useMapi
            End Get
            Set(ByVal value As Boolean)
                m_useMapi = value
            End Set
        End Property

        ''' <summary>
        ''' Reads the mail file; False when it is missing or no mail.
        ''' </summary>
        Public Function Open(ByVal fileName As String) As Boolean Implements Library.Open
            m_subject = String.Empty : m_senderAddress = String.Empty : m_senderName = String.Empty : m_replyAddress = String.Empty
            m_messageId = String.Empty : m_mimeType = String.Empty : m_body = String.Empty : m_plainText = String.Empty
            m_bodyKind = BodyType.Text
            m_recipients.Clear()
            m_attachments.Clear()
            Try
                If IO.Path.GetExtension(fileName).Equals(".msg", StringComparison.OrdinalIgnoreCase) Then
                    ReadOutlook(fileName)
                Else
                    ReadMime(fileName)
                End If
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        Private Sub AddRecipient(ByVal kind As String, ByVal address As String)
            If String.IsNullOrEmpty(address) Then Return
            If Not m_recipients.ContainsKey(kind) Then m_recipients(kind) = New List(Of String)
            m_recipients(kind).Add(address)
        End Sub

        Private Sub ReadOutlook(ByVal fileName As String)
            Using message As New MsgReader.Outlook.Storage.Message(fileName)
                m_subject = message.Subject
                If message.Sender IsNot Nothing Then
                    m_senderAddress = message.Sender.Email
                    m_senderName = message.Sender.DisplayName
                End If
                If message.Headers IsNot Nothing Then
                    If message.Headers.ReplyTo IsNot Nothing Then m_replyAddress = message.Headers.ReplyTo.Address
                    m_messageId = message.Headers.MessageId
                End If
                m_mimeType = "application/vnd.ms-outlook"
                For Each recipient As MsgReader.Outlook.Storage.Recipient In message.Recipients
                    AddRecipient(If(recipient.Type.HasValue, recipient.Type.Value.ToString(), "To"), recipient.Email)
                Next
                If Not String.IsNullOrEmpty(message.BodyHtml) Then
                    m_body = message.BodyHtml
                    m_bodyKind = BodyType.Html
                ElseIf Not String.IsNullOrEmpty(message.BodyRtf) Then
                    m_body = message.BodyRtf
                    m_bodyKind = BodyType.Rtf
                Else
                    m_body = message.BodyText
                End If
                m_plainText = If(message.BodyText, String.Empty)
                For Each item As Object In message.Attachments
                    Dim attachment As MsgReader.Outlook.Storage.Attachment = TryCast(item, MsgReader.Outlook.Storage.Attachment)
                    If attachment IsNot Nothing Then m_attachments.Add(New KeyValuePair(Of String, Byte())(attachment.FileName, attachment.Data))
                Next
            End Using
        End Sub

        Private Sub ReadMime(ByVal fileName As String)
            Dim message As MsgReader.Mime.Message = MsgReader.Mime.Message.Load(New IO.FileInfo(fileName))
            Dim headers As MsgReader.Mime.Header.MessageHeader = message.Headers
            m_subject = If(headers.Subject, String.Empty)
            If headers.From IsNot Nothing Then
                m_senderAddress = headers.From.Address
                m_senderName = headers.From.DisplayName
            End If
            If headers.ReplyTo IsNot Nothing Then m_replyAddress = headers.ReplyTo.Address
            m_messageId = If(headers.MessageId, String.Empty)
            m_mimeType = If(headers.ContentType IsNot Nothing, headers.ContentType.MediaType, "message/rfc822")
            For Each address As MsgReader.Mime.Header.RfcMailAddress In headers.To
                AddRecipient("To", address.Address)
            Next
            For Each address As MsgReader.Mime.Header.RfcMailAddress In headers.Cc
                AddRecipient("Cc", address.Address)
            Next
            For Each address As MsgReader.Mime.Header.RfcMailAddress In headers.Bcc
                AddRecipient("Bcc", address.Address)
            Next
            If message.TextBody IsNot Nothing Then m_plainText = message.TextBody.GetBodyAsText()
            If message.HtmlBody IsNot Nothing Then
                m_body = message.HtmlBody.GetBodyAsText()
                m_bodyKind = BodyType.Html
            Else
                m_body = m_plainText
            End If
            For Each part As MsgReader.Mime.MessagePart In message.Attachments
                m_attachments.Add(New KeyValuePair(Of String, Byte())(part.FileName, part.Body))
            Next
        End Sub

        Public ReadOnly Property Subject() As String Implements Library.Subject
            Get
                Return m_subject
            End Get
        End Property

        Public ReadOnly Property SenderAddress() As String Implements Library.SenderAddress
            Get
                Return m_senderAddress
            End Get
        End Property

        Public ReadOnly Property SenderName() As String Implements Library.SenderName
            Get
                Return m_senderName
            End Get
        End Property

        Public ReadOnly Property ReplyAddress() As String Implements Library.ReplyAddress
            Get
                Return m_replyAddress
            End Get
        End Property

        Public ReadOnly Property MessageId() As String Implements Library.MessageId
            Get
                Return m_messageId
            End Get
        End Property

        Public ReadOnly Property MimeType() As String Implements Library.MimeType
            Get
                Return m_mimeType
            End Get
        End Property

        Public ReadOnly Property Body() As String Implements Library.Body
            Get
                Return m_body
            End Get
        End Property

        Public ReadOnly Property BodyKind() As BodyType Implements Library.BodyKind
            Get
                Return m_bodyKind
            End Get
        End Property

        Public ReadOnly Property PlainText() As String Implements Library.PlainText
            Get
                Return m_plainText
            End Get
        End Property

        ''' <summary>
        ''' The addresses of the recipients of a kind: To, Cc or Bcc.
        ''' </summary>
        Public Function GetRecipients(ByVal kind As String) As List(Of String) Implements Library.GetRecipients
            If m_recipients.ContainsKey(kind) Then Return New List(Of String)(m_recipients(kind))
            Return New List(Of String)
        End Function

        ''' <summary>
        ''' Writes each attachment into folder under its own name, made unique with a number where
        ''' a file of that name is there; returns the paths written.
        ''' </summary>
        Public Function SaveAttachments(ByVal folder As String) As List(Of String) Implements Library.SaveAttachments
            Dim paths As New List(Of String)
            IO.Directory.CreateDirectory(folder)
            For Each attachment As KeyValuePair(Of String, Byte()) In m_attachments
                Dim name As String = If(String.IsNullOrEmpty(attachment.Key), "attachment", IO.Path.GetFileName(attachment.Key))
                Dim path As String = IO.Path.Combine(folder, name)
                Dim n As Integer = 1
                While IO.File.Exists(path)
                    path = IO.Path.Combine(folder, IO.Path.GetFileNameWithoutExtension(name) & n.ToString() & IO.Path.GetExtension(name))
                    n += 1
                End While
                IO.File.WriteAllBytes(path, If(attachment.Value, New Byte() {}))
                paths.Add(path)
            Next
            Return paths
        End Function

    End Class

End Namespace
