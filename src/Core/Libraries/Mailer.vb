Imports Core.Bals
Imports System.Net.Mail
Imports System.Net
Imports System.IO

Namespace Global.Core.Libraries
    ''' <summary>
    ''' Settings, address lists and attachments accumulate in fields. Each Sendmail call builds a
    ''' new MailMessage and SmtpClient from their current values, so the same instance can be
    ''' changed and sent again.
    ''' </summary>
    Public Class Mailer
        ''' <summary>
        ''' Pairs a file path with an optional display name. When the display name is not blank, it
        ''' replaces the file name recipients see on the attachment.
        ''' </summary>
        Public Class MailAttachment

            Private _filepath As String = ""
            Private _filealias As String = ""

            Public Property FilePath As String
                Get
                    Return _filepath
                End Get
                Set(ByVal value As String)
                    _filepath = value
                End Set
            End Property

            Public Property FileAlias As String
                Get
                    Return _filealias
                End Get
                Set(ByVal value As String)
                    _filealias = value
                End Set
            End Property

            Public Sub New(ByVal fpath As String, ByVal falias As String)
                _filepath = fpath
                _filealias = falias
            End Sub

        End Class

        Private _sender As String = ""
        Private _replyTo As String = ""
        Private _recipient As String = ""
        Private _toList As New List(Of String)
        Private _ccList As New List(Of String)
        Private _bccList As New List(Of String)
        Private _subject As String = ""
        Private _body As String = ""
        ''' <summary>
        ''' Bodies go out as HTML unless the caller sets IsBodyHtml to False.
        ''' </summary>
        Private _isBodyHtml As Boolean = True
        ''' <summary>
        ''' The defaults send through a server on the local machine, port 25, with no SSL and no
        ''' login.
        ''' </summary>
        Private _smtpserver As String = "localhost"
        Private _smtpServerPort As String = "25"
        Private _smtpServerUseSSL As Boolean = False
        Private _smtpClientUsername As String = ""
        Private _smtpClientPassword As String = ""
        ''' <summary>
        ''' These three integers sit behind String properties, so each setter converts implicitly
        ''' and a non-numeric string throws on assignment. MaxIdleTime is in milliseconds, so the
        ''' default of 1 lets an idle connection be closed almost at once.
        ''' </summary>
        Private _sendEmailMaxIdleTime As Integer = 1
        Private _sendEmailConnectionLimit As Integer = 1
        ''' <summary>
        ''' The number of attempts whose failures are absorbed; Sendmail makes one further attempt
        ''' after the last of them.
        ''' </summary>
        Private _sendEmailMaximumRetry As Integer = 1
        Private _attachmentList As New List(Of MailAttachment)

        Public Property Sender As String
            Get
                Return _sender
            End Get
            Set(ByVal value As String)
                _sender = value
            End Set
        End Property
        Public Property ReplyTo As String
            Get
                Return _replyTo
            End Get
            Set(ByVal value As String)
                _replyTo = value
            End Set
        End Property

        Public Property Recipient As String
            Get
                Return _recipient
            End Get
            Set(ByVal value As String)
                _recipient = value
            End Set
        End Property

        Public Property Subject As String
            Get
                Return _subject
            End Get
            Set(ByVal value As String)
                _subject = value
            End Set
        End Property

        Public Property Body As String
            Get
                Return _body
            End Get
            Set(ByVal value As String)
                _body = value
            End Set
        End Property

        Public Property IsBodyHtml As Boolean
            Get
                Return _isBodyHtml
            End Get
            Set(ByVal value As Boolean)
                _isBodyHtml = value
            End Set
        End Property

        Public Property SmtpServer As String
            Get
                Return _smtpserver
            End Get
            Set(ByVal value As String)
                _smtpserver = value
            End Set
        End Property

        ''' <summary>
        ''' Held as text and converted to an integer when assigned to SmtpClient.Port, so it must
        ''' contain a number.
        ''' </summary>
        Public Property SmtpServerPort As String
            Get
                Return _smtpServerPort
            End Get
            Set(value As String)
                _smtpServerPort = value
            End Set
        End Property

        Public Property SmtpServerUseSSL As Boolean
            Get
                Return _smtpServerUseSSL
            End Get
            Set(value As Boolean)
                _smtpServerUseSSL = value
            End Set
        End Property

        Public Property SmtpClientUsername As String
            Get
                Return _smtpClientUsername
            End Get
            Set(value As String)
                _smtpClientUsername = value
            End Set
        End Property

        Public Property SmtpClientPassword As String
            Get
                Return _smtpClientPassword
            End Get
            Set(value As String)
                _smtpClientPassword = value
            End Set
        End Property

        Public Property SendEmailMaxIdleTime As String
            Get
                Return _sendEmailMaxIdleTime
            End Get
            Set(value As String)
                _sendEmailMaxIdleTime = value
            End Set
        End Property

        Public Property SendEmailConnectionLimit As String
            Get
                Return _sendEmailConnectionLimit
            End Get
            Set(value As String)
                _sendEmailConnectionLimit = value
            End Set
        End Property

        Public Property SendEmailMaximumRetry As String
            Get
                Return _sendEmailMaximumRetry
            End Get
            Set(value As String)
                _sendEmailMaximumRetry = value
            End Set
        End Property

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Addresses are kept as plain strings and parsed only when Sendmail adds them to the
        ''' message. A malformed address therefore fails at send time, not here.
        ''' </summary>
        Public Sub AddTo(toemail As String)
            _toList.Add(toemail)
        End Sub

        Public Sub AddCC(cc As String)
            _ccList.Add(cc)
        End Sub

        Public Sub AddBcc(bcc As String)
            _bccList.Add(bcc)
        End Sub

        ''' <summary>
        ''' The file must exist at this moment for the attachment to be recorded; a missing path is
        ''' dropped without any error. The file itself is read only later, in Sendmail.
        ''' </summary>
        Public Sub AddAttachment(locationPath As String, fileAlias As String)
            Dim fi As New System.IO.FileInfo(locationPath)
            If fi.Exists Then
                _attachmentList.Add(New MailAttachment(locationPath, fileAlias))
            End If
        End Sub

        Public Sub ClearTo()
            _toList.Clear()
        End Sub

        Public Sub ClearCC()
            _ccList.Clear()
        End Sub

        Public Sub ClearBcc()
            _bccList.Clear()
        End Sub

        ''' <summary>
        ''' These getters return the live lists, not copies, so changes a caller makes to them alter
        ''' who receives the next message.
        ''' </summary>
        Public Function GetToList() As List(Of String)
            Return _toList
        End Function

        Public Function GetCCList() As List(Of String)
            Return _ccList
        End Function

        Public Function GetBccList() As List(Of String)
            Return _bccList
        End Function

        Public Sub ClearAttachments()
            _attachmentList.Clear()
        End Sub

        ''' <summary>
        ''' List.Remove drops only the first matching entry and compares case-sensitively, unlike
        ''' RemoveAttachment.
        ''' </summary>
        Public Sub RemoveTo(toemail As String)
            _toList.Remove(toemail)
        End Sub

        Public Sub RemoveCC(cc As String)
            _ccList.Remove(cc)
        End Sub

        Public Sub RemoveBcc(bcc As String)
            _bccList.Remove(bcc)
        End Sub

        ''' <summary>
        ''' Removes only the first attachment whose path matches, ignoring case. For example, with
        ''' "C:\A.txt" listed twice, passing "c:\a.txt" removes the first entry and keeps the
        ''' second. A path not in the list changes nothing.
        ''' </summary>
        Public Sub RemoveAttachment(locationPath As String)
            Dim idx As Integer = -1
            Dim n As Integer = 0
            For Each ma As MailAttachment In _attachmentList
                If String.Compare(locationPath, ma.FilePath, True) = 0 Then
                    idx = n
                    Exit For
                End If
                n = n + 1
            Next
            If idx > -1 Then
                _attachmentList.RemoveAt(idx)
            End If
        End Sub

        Public Sub Sendmail()

            ' Recipient becomes the first To address, ahead of the AddTo entries. This MailMessage
            ' constructor rejects an empty sender or recipient, so both must be set even when
            ' AddTo supplies the other addresses.
            Dim m As New MailMessage(_sender, _recipient, _subject, _body)
            Try
            ' Written as a raw header, and only when ReplyTo is not blank after trimming.
            If Len(Trim(ReplyTo)) > 0 Then
                m.Headers.Add("Reply-To", ReplyTo)
            End If
            m.IsBodyHtml = _isBodyHtml

            For Each addr As String In _toList
                m.To.Add(addr)
            Next

            For Each addr As String In _ccList
                m.CC.Add(addr)
            Next

            For Each addr As String In _bccList
                m.Bcc.Add(addr)
            Next

            'ADD THE ATTACHMENTS
            For Each ma As MailAttachment In _attachmentList
                ' Creating the attachment reads the file at its stored path, so a file deleted
                ' after AddAttachment makes Sendmail throw here, before any send attempt.
                Dim a As New System.Net.Mail.Attachment(ma.FilePath)
                If Len(Trim(ma.FileAlias)) > 0 Then
                    a.ContentDisposition.FileName = ma.FileAlias
                    ' Mono's SmtpClient writes the attachment's Name over the disposition's file name.
                    a.Name = ma.FileAlias
                End If
                m.Attachments.Add(a)
            Next

            'INIT THE SMTP CLIENT
            Dim SmtpMail As New SmtpClient(_smtpserver)
            SmtpMail.Port = _smtpServerPort
            SmtpMail.EnableSsl = _smtpServerUseSSL

            ' Credentials are attached only when both the username and the password are non-blank;
            ' otherwise the client connects without logging in.
            If Len(Trim(_smtpClientUsername)) > 0 And Len(Trim(_smtpClientPassword)) > 0 Then
                SmtpMail.Credentials = New System.Net.NetworkCredential(_smtpClientUsername, _smtpClientPassword)
            End If

            Try
                SmtpMail.ServicePoint.MaxIdleTime = _sendEmailMaxIdleTime
                SmtpMail.ServicePoint.ConnectionLimit = _sendEmailConnectionLimit
            Catch ex As NotImplementedException
                ' Mono's SmtpClient has no ServicePoint; it opens a connection for each message.
            End Try

            ' With maxtry 3, failures on tries 1 and 2 are absorbed and the loop moves on at once
            ' with no delay. A failure on try 3 triggers the extra Send in the Catch, and if that
            ' also fails, its exception reaches the caller. That makes up to four attempts in all,
            ' or two when maxtry is 1.
            Dim maxtry As Integer = _sendEmailMaximumRetry
            If maxtry > 0 Then
                For i As Integer = 1 To maxtry
                    Try
                        SmtpMail.Send(m)
                        Exit For
                    Catch ex As Exception
                        If i = maxtry Then
                            'ERROR ON LAST TRY, SINCE AN EXCEPTION WAS THROWN WE SHOULD STOP HERE
                            'AND SEND THE ERROR TO THE EXTERNAL HANDLER.
                            '----------------------------------------------------------------------
                            'QUICK WORKAROUND TO RETRY ONE MORE TIME BEFORE RELEASING THE REAL
                            'EXCEPTION TO THE HOST PROGRAM.
                            '----------------------------------------------------------------------
                            SmtpMail.Send(m)
                        End If
                    End Try
                Next
            Else
                ' A zero or negative retry count sends once with no Catch, so any failure goes
                ' straight to the caller.
                SmtpMail.Send(m)
            End If
            Finally
                m.Dispose()
            End Try

        End Sub
    End Class
End Namespace
