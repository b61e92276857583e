Imports Core.Bals
Namespace Global.Core.Libraries
''' <summary>
''' Construct with a template, optionally set Sender, ParentID and ParentObjectID, add recipients
''' and attachments, then call SendEmail. The lists only ever grow and are never cleared, so a
''' second SendEmail call sends to the same recipients again and adds further parameters to the same
''' template.
''' </summary>
Public Class SendTemplateEmail
    Inherits BaseBal

#Region "Private Variables"

    ''' <summary>
    ''' When set, its ID supplies the template's Sender fields. Otherwise SendEmail falls back to
    ''' the current user ID.
    ''' </summary>
    Private _sender As User
    Private _emailtemplate As EmailTemplate

    ''' <summary>
    ''' Both parent values are copied unchanged onto the saved EmailMessage record, and stay 0 when
    ''' never set.
    ''' </summary>
    Private _parentObjectID As Int32 = 0
    Private _parentID As Int32 = 0
    ''' <summary>
    ''' A blank or whitespace-only value means the template's routing email is used as the sending
    ''' address.
    ''' </summary>
    Private _sendEmailFromAddress As String = ""

    ''' <summary>
    ''' The first entry becomes the mailer's primary Recipient, and later entries are added as
    ''' further To addresses. Duplicates are not filtered.
    ''' </summary>
    Private _toList As New List(Of String)
    Private _ccList As New List(Of String)
    Private _bccList As New List(Of String)

    'Attachments
    Private _attachmentList As New List(Of Mailer.MailAttachment)

#End Region

#Region "Properties"

    Public Property Sender() As User
        Get
            Return _sender
        End Get
        Set(ByVal value As User)
            _sender = value
        End Set
    End Property

    Public Property ParentID() As Integer
        Get
            Return _parentID
        End Get
        Set(ByVal value As Integer)
            _parentID = value
        End Set
    End Property

    Public Property ParentObjectID() As Integer
        Get
            Return _parentObjectID
        End Get
        Set(ByVal value As Integer)
            _parentObjectID = value
        End Set
    End Property

    Public Property SendEmailFromAddress() As String
        Get
            Return _sendEmailFromAddress
        End Get
        Set(ByVal value As String)
            _sendEmailFromAddress = value
        End Set
    End Property

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Without a sender address, SendEmail takes the From address from the template's routing email
    ''' setting.
    ''' </summary>
    Public Sub New(ByVal emailtemplate As Bals.EmailTemplate)
        _emailtemplate = emailtemplate

    End Sub

    'Overloaded New created with extra parameter for the sender address
    Public Sub New(ByVal emailtemplate As Bals.EmailTemplate, ByVal sendEmailFromAddress As String)
        _emailtemplate = emailtemplate
        _sendEmailFromAddress = sendEmailFromAddress

    End Sub
#End Region

#Region "Methods"


    ''' <summary>
    ''' Addresses are stored as given, with no validation or duplicate check, and are only used when
    ''' SendEmail runs.
    ''' </summary>
    Public Sub AddTo(ByVal email As String)
        _toList.Add(email)

    End Sub
    Public Sub AddCC(ByVal email As String)
        _ccList.Add(email)

    End Sub
    Public Sub AddBcc(ByVal email As String)
        _bccList.Add(email)

    End Sub


    ''' <summary>
    ''' A path whose file does not exist at call time is skipped without an error. SendEmail checks
    ''' existence again before recording attachment details.
    ''' </summary>
    Public Sub AddAttachment(ByVal locationPath As String, ByVal filealias As String)
        Dim objFileInfo As IO.FileInfo = New IO.FileInfo(locationPath)

        If (objFileInfo.Exists) Then
            _attachmentList.Add(New Mailer.MailAttachment(locationPath, filealias))
        End If

    End Sub
    

    ''' <summary>
    ''' Returns True without sending or saving anything when the template has notifications
    ''' disabled. Otherwise it returns True after a successful send and False when sending throws,
    ''' and the message record is saved in both cases.
    ''' </summary>
    Public Function SendEmail(ByVal connectionString As String, ByVal currentuserID As Integer) As Boolean

        If (_emailtemplate.Core__IsEmailNotificationEnabled = False) Then
            Return True
        End If

        Dim isdelivered As Boolean = True

        ' Stays empty when no To address was added, so the mailer then gets an empty primary
        ' recipient.
        Dim totoaddresss As String = ""
        If (_toList.Count > 0) Then
            totoaddresss = _toList(0)
        End If

        ' Sender fields come from the explicit Sender if one is set, or else from the current user
        ' when its ID is positive. With neither, no Sender parameters are added.
        If (Sender IsNot Nothing) Then
            ''Add sender fields
            Dim o As Bals.Objects = New Bals.Objects(connectionString, currentuserID)
            Dim objecttypeid As String = o.GetIdByName("User")
            _emailtemplate.AddObjectFieldParameters(objecttypeid, Sender.ID, "Sender")
        Else
            If (currentuserID > 0) Then
                Dim obj As Bals.Objects = New Bals.Objects(connectionString, currentuserID)
                Dim objecttypeid As String = obj.GetIdByName("User")
                _emailtemplate.AddObjectFieldParameters(objecttypeid, currentuserID, "Sender")
            End If

        End If

        ''Add basic fields
        _emailtemplate.AddParameter("{#SiteURL#}", _emailtemplate.Core__StartURL)

        ''Parse template
        _emailtemplate.ParseTemplate()

        ''Create Email Objects
        Dim emailobj As Mailer = New Mailer()
        ' Every parameter has to be added before ParseTemplate runs, because the parsed subject
        ' and body are read straight after it.
        emailobj.Subject = _emailtemplate.ParsedSubject
        emailobj.Body = _emailtemplate.ParsedBody
        ' Trim runs before Len, so a whitespace-only override counts as empty; for example, " "
        ' gives length 0 and the routing email is used.
        If Len(Trim(_sendEmailFromAddress)) > 0 Then
            emailobj.Sender = _sendEmailFromAddress
        Else
            emailobj.Sender = _emailtemplate.Core__SMTPEmailServiceRoutingEmail__Name
        End If
        emailobj.Recipient = totoaddresss
        emailobj.SmtpServer = _emailtemplate.Core__SMTPServer
        emailobj.SmtpServerPort = _emailtemplate.Core__SMTPServerPort
        emailobj.SmtpServerUseSSL = _emailtemplate.Core__SMTPServerUseSSL
        emailobj.SmtpClientUsername = _emailtemplate.Core__SMTPClientUsername
        emailobj.SmtpClientPassword = _emailtemplate.Core__SMTPClientPassword
        emailobj.SendEmailConnectionLimit = _emailtemplate.Core__SendEmailConnectionLimit
        emailobj.SendEmailMaxIdleTime = _emailtemplate.Core__SendEmailMaxIdleTime
        emailobj.SendEmailMaximumRetry = _emailtemplate.Core__SendEmailMaximumRetry
        emailobj.IsBodyHtml = _emailtemplate.IsHTMLBody

        'Add to email addresses
        Dim count As Int32 = 0

        ' The first entry is skipped because it is already the Recipient. For example, with a, b
        ' and c, a is the Recipient and b and c go through AddTo at count 2 and 3.
        For Each recepient In _toList
            count += 1
            If count > 1 Then
                emailobj.AddTo(recepient)

            End If
        Next

        For Each recepientCC In _ccList
            emailobj.AddCC(recepientCC)

        Next

        'Add Bcc email address

        For Each recepientBCC In _bccList
            emailobj.AddBcc(recepientBCC)
        Next

        '***Attachments***
        For Each attachmentItem In _attachmentList
            emailobj.AddAttachment(attachmentItem.FilePath, attachmentItem.FileAlias)

        Next


        ''Create Email Messsage object
        Dim messageRecord As EmailMessage = New EmailMessage(connectionString, currentuserID)
        ' The record copies the parsed subject and body from the mailer, so it stores the text
        ' that was actually sent.
        messageRecord.Subject = emailobj.Subject
        messageRecord.Body = emailobj.Body
        messageRecord.IsHTMLBody = emailobj.IsBodyHtml
        messageRecord.FromName = _emailtemplate.Core__SMTPEmailServiceName
        messageRecord.FromAddress = emailobj.Sender
        ' All To addresses, the first included, are joined with semicolons, so a and b give "a;b"
        ' and an empty list gives an empty string.
        messageRecord.ToAddress = String.Join(";", _toList.ToArray())
        messageRecord.CCAddress = String.Join(";", _ccList.ToArray())
        messageRecord.BccAddress = String.Join(";", _bccList.ToArray())
        messageRecord.ParentID = _parentID
        messageRecord.ParentObjectID = _parentObjectID


        'Send the email
        Try
            ' Any exception from Sendmail counts as a failed send, whatever its type.
            emailobj.Sendmail()

            ' The status is stored as the enum member's name. DeliveredDate is set in UTC and only
            ' on success.
            messageRecord.Status = Bals.EmailMessages.Statuses.Sent.ToString()
            messageRecord.DeliveredDate = System.DateTime.UtcNow
            isdelivered = True

        Catch Ex As Exception
            Dim recordid As Int32
            ' Logging runs in its own Try, so an error while logging still leaves the message
            ' marked Undelivered and saved.
            Try
                Dim objerror As Bals.Error = New Bals.Error(connectionString, currentuserID)
                objerror.Description = Ex.Message.ToString()

                ' Outside a web request HttpContext.Current is Nothing, so the URL is left unset
                ' and the host address comes from a DNS lookup of the local machine instead of the
                ' client.
                If (System.Web.HttpContext.Current IsNot Nothing) Then
                    ' The inner exception's text is preferred; otherwise the whole exception's
                    ' ToString, including its stack trace, is kept.
                    If (Ex.InnerException IsNot Nothing) Then
                        objerror.InnerException = Ex.InnerException.ToString()
                    Else
                        objerror.InnerException = Ex.ToString()

                    End If
                    objerror.URL = System.Web.HttpContext.Current.Request.Path & "?" & System.Web.HttpContext.Current.Request.ServerVariables("QUERY_STRING")
                    objerror.HostAddress = System.Web.HttpContext.Current.Request.UserHostAddress.ToString()
                Else
                    Dim host As System.Net.IPHostEntry = System.Net.Dns.GetHostEntry(System.Net.Dns.GetHostName())
                    If (Ex.InnerException IsNot Nothing) Then
                        objerror.InnerException = Ex.InnerException.ToString()
                    Else
                        objerror.InnerException = Ex.ToString()

                    End If
                    ' Takes the first address the local host entry lists.
                    objerror.HostAddress = host.AddressList(0).ToString()

                End If

                Dim objserror As Bals.Errors = New Bals.Errors(connectionString, currentuserID)
                recordid = objserror.InsertError(objerror, False).RecordID

            Catch objexception As System.Exception

            End Try

            messageRecord.Status = Bals.EmailMessages.Statuses.Undelivered.ToString()
            isdelivered = False

        End Try


        ''Save the email
        Dim objEmailMessages As Bals.EmailMessages = New Bals.EmailMessages(connectionString, currentuserID)
        ' The message is saved whether or not it was sent, and its RecordID becomes the parent of
        ' the attachment records inserted below.
        Dim emailMessageID As Integer = objEmailMessages.InsertEmailMessage(messageRecord).RecordID
        Try
            ' Attachment details are recorded only after the message insert because they need its
            ' ID. Errors here are caught, so they never change the returned result.
            If (_attachmentList.Count > 0) Then
                Dim objobject As Bals.Objects = New Bals.Objects(connectionString, currentuserID)
                Dim objectID As Integer = objobject.GetIdByName("EmailMessage")
                For Each attachmentItem In _attachmentList
                    Dim fileinfoAttachment As IO.FileInfo = New IO.FileInfo(attachmentItem.FilePath)
                    ' Files that no longer exist are skipped here even though they were present
                    ' when added.
                    If (fileinfoAttachment.Exists) Then
                        Dim attachmentObject As Bals.Attachment = New Bals.Attachment(connectionString, currentuserID)
                        attachmentObject.Name = attachmentItem.FileAlias
                        ' The content type is the extension without its dot, so "report.pdf" gives
                        ' "pdf".
                        attachmentObject.ContentType = Replace(fileinfoAttachment.Extension, ".", "")
                        ' The length is the file size in bytes at save time.
                        attachmentObject.BodyLength = fileinfoAttachment.Length
                        attachmentObject.Filename = fileinfoAttachment.Name
                        attachmentObject.ParentObjectID = objectID
                        attachmentObject.ParentID = emailMessageID
                        Dim objattachments As Bals.Attachments = New Bals.Attachments(connectionString, currentuserID)
                        Dim attachmentinsert As ReturnItem = objattachments.InsertAttachment(0, attachmentObject)

                    End If

                Next

            End If

        Catch ex As Exception

        End Try

        ' Reflects only the send attempt. An exception from InsertEmailMessage is not caught, so
        ' it propagates instead of a value being returned.
        Return isdelivered

    End Function


#End Region

End Class

End Namespace
