Imports System.Web
Imports Core.Enums
Imports Core.Libraries

''' <summary>
''' Holds one stored email template together with the system mail settings, and turns the
''' template's subject and body into final text by replacing placeholder tokens. The ID
''' constructor calls OnLoad, which fetches the template row and settings record 1 and hands
''' both to LoadDataRow. LoadDataRow copies every column into fields and seeds ParsedSubject and
''' ParsedBody from the raw subject and body. Callers then fill the shared _params table through
''' AddParameter or AddObjectFieldParameters and finally call ParseTemplate, which rewrites the
''' parsed copies in place. A token keeps the first value added for it, so parameters must be
''' removed before they can be given a new value.
''' </summary>
Public Class EmailTemplate
    Inherits BaseBal


    Private _connection As SqlClient.SqlConnection = New SqlClient.SqlConnection
    Private _connectionString As String = ""
    ''' <summary>
    ''' Passed to every helper this class builds (EmailTemplates, Cores, Object, Objects, User),
    ''' and also used to load the User whose locale formats dates and times.
    ''' </summary>
    Private _currentuserID As Integer = 0
    Private _ID As Integer = 0
    Public ReadOnly Property ID() As Integer
        Get
            Return _ID
        End Get
    End Property

    Private _guID As String = ""
    Public ReadOnly Property GuID() As String
        Get
            Return _guID
        End Get
    End Property

    Private _name As String = ""
    Public Property Name() As String
        Get
            Return _name
        End Get
        Set(ByVal value As String)
            _name = value
        End Set
    End Property

    Private _description As String = ""
    Public Property Description() As String
        Get
            Return _description
        End Get
        Set(ByVal value As String)
            _description = value
        End Set
    End Property

    Private _ownerID As Integer = 0
    Public Property OwnerID() As Integer
        Get
            Return _ownerID
        End Get
        Set(ByVal value As Integer)
            _ownerID = value
        End Set
    End Property

    Private _createdByID As Integer = 0
    Public ReadOnly Property CreatedByID() As Integer
        Get
            Return _createdByID
        End Get
    End Property

    Private _lastModifiedByID As Integer = 0
    Public ReadOnly Property LastModifiedByID() As Integer
        Get
            Return _lastModifiedByID
        End Get
    End Property

    ''' <summary>
    ''' Set when the object is built and kept when the row's createdDate is DBNull, so an
    ''' unloaded or null-dated template reports its construction time in UTC.
    ''' </summary>
    Private _createdDate As Date = Date.UtcNow
    Public ReadOnly Property CreatedDate() As Date
        Get
            Return _createdDate
        End Get
    End Property

    Private _lastModifiedDate As Date = Date.UtcNow
    Public ReadOnly Property LastModifiedDate() As Date
        Get
            Return _lastModifiedDate
        End Get
    End Property

    Private _isActive As Boolean = False
    Public Property IsActive() As Boolean
        Get
            Return _isActive
        End Get
        Set(ByVal value As Boolean)
            _isActive = value
        End Set
    End Property

    Private _isDeleted As Boolean = False
    Public ReadOnly Property IsDeleted() As Boolean
        Get
            Return _isDeleted
        End Get
    End Property

    Private _isSystem As Boolean = False
    Public Property IsSystem() As Boolean
        Get
            Return _isSystem
        End Get
        Set(ByVal value As Boolean)
            _isSystem = value
        End Set
    End Property

    Private _subject As String = ""
    Public Property Subject() As String
        Get
            Return _subject
        End Get
        Set(ByVal value As String)
            _subject = value
        End Set
    End Property

    Private _body As String = ""
    Public Property Body() As String
        Get
            Return _body
        End Get
        Set(ByVal value As String)
            _body = value
        End Set
    End Property

    Private _isHTMLBody As Boolean = False
    Public Property IsHTMLBody() As Boolean
        Get
            Return _isHTMLBody
        End Get
        Set(ByVal value As Boolean)
            _isHTMLBody = value
        End Set
    End Property

    Private _owner__Name As String = ""
    Public ReadOnly Property Owner__Name() As String
        Get
            Return _owner__Name
        End Get
    End Property

    Private _createdBy__Name As String = ""
    Public ReadOnly Property CreatedBy__Name() As String
        Get
            Return _createdBy__Name
        End Get
    End Property

    Private _lastModifiedBy__Name As String = ""
    Public ReadOnly Property LastModifiedBy__Name() As String
        Get
            Return _lastModifiedBy__Name
        End Get
    End Property

    ''' <summary>
    ''' Working copy that ParseTemplate rewrites. It stays empty until LoadDataRow copies the
    ''' raw subject into it, so parsing an unloaded template yields an empty string.
    ''' </summary>
    Private _parsedSubject As String = ""
    Public ReadOnly Property ParsedSubject() As String
        Get
            Return _parsedSubject
        End Get
    End Property

    Private _parsedBody As String = ""
    Public ReadOnly Property ParsedBody() As String
        Get
            Return _parsedBody
        End Get
    End Property

    ''' <summary>
    ''' Maps placeholder tokens such as "{#TODAY#}" or "{#Account.Name#}" to their replacement
    ''' text. Every add path skips keys that already exist, so the first value stored for a
    ''' token wins.
    ''' </summary>
    Private _params As New Hashtable

    ''' <summary>
    ''' Stays True unless the settings row holds a non-null value, so notifications count as
    ''' enabled when the column is null.
    ''' </summary>
    Private _Core__IsEmailNotificationEnabled As Boolean = True
    Public ReadOnly Property Core__IsEmailNotificationEnabled() As Boolean
        Get
            Return _Core__IsEmailNotificationEnabled
        End Get
    End Property

    Private _Core__StartURL As String = ""
    Public ReadOnly Property Core__StartURL() As String
        Get
            Return _Core__StartURL
        End Get
    End Property

    Private _Core__StartPage As String = ""
    Public ReadOnly Property Core__StartPage() As String
        Get
            Return _Core__StartPage
        End Get
    End Property

    Private _Core__SMTPServer As String = ""
    Public ReadOnly Property Core__SMTPServer() As String
        Get
            Return _Core__SMTPServer
        End Get
    End Property

    ''' <summary>
    ''' Kept as text. LoadDataRow overwrites it unconditionally with the trimmed column text, so
    ''' this "25" default only survives when no settings row is loaded.
    ''' </summary>
    Private _Core__SMTPServerPort As String = "25"
    Public ReadOnly Property Core__SMTPServerPort() As String
        Get
            Return _Core__SMTPServerPort
        End Get
    End Property

    Private _Core__SMTPServerUseSSL As Boolean = False
    Public ReadOnly Property Core__SMTPServerUseSSL() As Boolean
        Get
            Return _Core__SMTPServerUseSSL
        End Get
    End Property

    Private _Core__SMTPEmailServiceName As String = ""
    Public ReadOnly Property Core__SMTPEmailServiceName() As String
        Get
            Return _Core__SMTPEmailServiceName
        End Get
    End Property

    Private _Core__SMTPEmailServiceRoutingEmail__Name As String = ""
    Public ReadOnly Property Core__SMTPEmailServiceRoutingEmail__Name() As String
        Get
            Return _Core__SMTPEmailServiceRoutingEmail__Name
        End Get
    End Property

    Private _Core__SMTPClientUsername As String = ""
    Public ReadOnly Property Core__SMTPClientUsername() As String
        Get
            Return _Core__SMTPClientUsername
        End Get
    End Property

    Private _Core__SMTPClientPassword As String = ""
    Public ReadOnly Property Core__SMTPClientPassword() As String
        Get
            Return _Core__SMTPClientPassword
        End Get
    End Property

    ''' <summary>
    ''' These three limits default to 1 and keep that value whenever the matching settings
    ''' column is not numeric.
    ''' </summary>
    Private _Core__SendEmailMaxIdleTime As Integer = 1
    Public ReadOnly Property Core__SendEmailMaxIdleTime() As Integer
        Get
            Return _Core__SendEmailMaxIdleTime
        End Get
    End Property

    Private _Core__SendEmailConnectionLimit As Integer = 1
    Public ReadOnly Property Core__SendEmailConnectionLimit() As Integer
        Get
            Return _Core__SendEmailConnectionLimit
        End Get
    End Property

    Private _Core__SendEmailMaximumRetry As Integer = 1
    Public ReadOnly Property Core__SendEmailMaximumRetry() As Integer
        Get
            Return _Core__SendEmailMaximumRetry
        End Get
    End Property

    ''' <summary>
    ''' Loads nothing. The fields keep their defaults and the parsed text stays empty until the
    ''' caller supplies rows through LoadDataRow.
    ''' </summary>
    Public Sub New(ByVal connectionString As String, ByVal currentuserID As Integer)
        _connection = New SqlClient.SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID
    End Sub

    ''' <summary>
    ''' Loads the template at once. Afterwards an ID of 0 means the template or the settings row
    ''' could not be found.
    ''' </summary>
    Public Sub New(ByVal ID As Integer, ByVal connectionString As String, ByVal currentuserID As Integer)
        _connection = New SqlClient.SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID
        _ID = ID
        OnLoad()
    End Sub

    Private Sub OnLoad()
        Dim dt As EmailTemplates = New EmailTemplates(_connectionString, _currentuserID)
        Dim dr As DataRow = dt.GetEmailTemplate(_ID)
        ' The mail settings always come from the settings record with ID 1, whatever template
        ' is loaded.
        Dim drcore As DataRow = (New Bals.Cores(_connectionString, _currentuserID)).GetCore(1)
        ' LoadDataRow reads both rows, so it runs only when both were found. Otherwise every
        ' field keeps its default.
        If Not dr Is Nothing And Not drcore Is Nothing Then
            LoadDataRow(dr, drcore)
        Else
            _ID = 0
        End If

    End Sub

    ''' <summary>
    ''' Both tokens take the current UTC time, convert it to the user's local time, and format
    ''' it with the user's locale. A value a caller already set for either token is kept.
    ''' </summary>
    Private Sub SetupDefaultParameters(ByVal mycurrentuser As User)
        AddParameter("{#TODAY#}", mycurrentuser.GetLocaleDateString(mycurrentuser.GetLocalDateTime(Date.UtcNow)))
        AddParameter("{#NOW#}", mycurrentuser.GetLocaleDateTimeString(mycurrentuser.GetLocalDateTime(Date.UtcNow)))
    End Sub

    ''' <summary>
    ''' Public so a caller that already holds both rows can fill the object without a second
    ''' query. Integer columns are taken only when IsNumeric is true and date and flag columns
    ''' only when not DBNull; otherwise the defaults stay. Text columns are trimmed. Every named
    ''' column must exist in its row, or the DataRow indexer throws.
    ''' </summary>
    Public Sub LoadDataRow(ByVal dr As DataRow, ByVal drcore As DataRow)
        Dim isNotNull As Boolean = IsNumeric(dr("id"))
        If isNotNull = True Then _ID = dr("id")
        _guID = Trim(dr("guID").ToString)
        _name = Trim(dr("name").ToString)
        _description = Trim(dr("description").ToString)
        isNotNull = IsNumeric(dr("ownerID"))
        If isNotNull = True Then _ownerID = dr("ownerID")
        isNotNull = IsNumeric(dr("createdByID"))
        If isNotNull = True Then _createdByID = dr("createdByID")
        isNotNull = IsNumeric(dr("lastModifiedByID"))
        If isNotNull = True Then _lastModifiedByID = dr("lastModifiedByID")
        isNotNull = Not (IsDBNull(dr("createdDate")))
        If isNotNull = True Then _createdDate = dr("createdDate")
        isNotNull = Not (IsDBNull(dr("lastModifiedDate")))
        If isNotNull = True Then _lastModifiedDate = dr("lastModifiedDate")
        isNotNull = Not (IsDBNull(dr("isActive")))
        If isNotNull = True Then _isActive = dr("isActive")
        isNotNull = Not (IsDBNull(dr("isDeleted")))
        If isNotNull = True Then _isDeleted = dr("isDeleted")
        isNotNull = Not (IsDBNull(dr("isSystem")))
        If isNotNull = True Then _isSystem = dr("isSystem")
        _subject = Trim(dr("subject").ToString)
        _body = Trim(dr("body").ToString)
        isNotNull = Not (IsDBNull(dr("isHTMLBody")))
        If isNotNull = True Then _isHTMLBody = dr("isHTMLBody")
        _owner__Name = Trim(dr("owner__Name").ToString)
        _createdBy__Name = Trim(dr("createdBy__Name").ToString)
        _lastModifiedBy__Name = Trim(dr("lastModifiedBy__Name").ToString)

        ' Taken from the raw, untrimmed columns, unlike _subject and _body, so the output
        ' keeps any leading and trailing whitespace. This also discards the results of any
        ' earlier ParseTemplate call.
        _parsedSubject = dr("subject").ToString
        _parsedBody = dr("body").ToString

        isNotNull = Not (IsDBNull(drcore("IsEmailNotificationEnabled")))
        If isNotNull = True Then _Core__IsEmailNotificationEnabled = drcore("IsEmailNotificationEnabled")
        _Core__StartURL = Trim(drcore("StartURL").ToString)
        _Core__StartPage = Trim(drcore("StartPage").ToString)
        _Core__SMTPServer = Trim(drcore("SMTPServer").ToString)
        _Core__SMTPServerPort = Trim(drcore("SMTPServerPort").ToString)
        isNotNull = Not (IsDBNull(drcore("SMTPServerUseSSL")))
        If isNotNull = True Then _Core__SMTPServerUseSSL = drcore("SMTPServerUseSSL")
        _Core__SMTPEmailServiceName = Trim(drcore("SMTPEmailServiceName").ToString)
        _Core__SMTPEmailServiceRoutingEmail__Name = Trim(drcore("SMTPEmailServiceRoutingEmail__Name").ToString)
        _Core__SMTPClientUsername = Trim(drcore("SMTPClientUsername").ToString)
        _Core__SMTPClientPassword = Trim(drcore("SMTPClientPassword").ToString)
        isNotNull = IsNumeric(drcore("SendEmailMaxIdleTime"))
        If isNotNull = True Then _Core__SendEmailMaxIdleTime = drcore("SendEmailMaxIdleTime")
        isNotNull = IsNumeric(drcore("SendEmailConnectionLimit"))
        If isNotNull = True Then _Core__SendEmailConnectionLimit = drcore("SendEmailConnectionLimit")
        isNotNull = IsNumeric(drcore("SendEmailMaximumRetry"))
        If isNotNull = True Then _Core__SendEmailMaximumRetry = drcore("SendEmailMaximumRetry")

    End Sub

    ''' <summary>
    ''' Adds one token per field of the object, in the form "{#alias.FieldName#}". For example,
    ''' alias "Account" and a field "Name" give "{#Account.Name#}". It also adds a detail-page
    ''' link token and the TODAY and NOW tokens.
    ''' </summary>
    Public Sub AddObjectFieldParameters(ByVal objectID As Integer, ByVal recordID As Integer, Optional ByVal objectAlias As String = "")
        Dim myObject As Bals.Object = New Bals.Object(objectID, _connectionString, _currentuserID)
        Dim mycurrentuser As User = New User(_currentuserID, _connectionString, _currentuserID)
        Dim fieldList As New List(Of String)
        For Each field As Bals.Field In myObject.Fields
            fieldList.Add(field.Name)
        Next

        ' A blank or whitespace-only alias falls back to the object's name. Passing different
        ' aliases lets two records of the same object fill separate token sets.
        If Len(Trim(objectAlias)) = 0 Then objectAlias = myObject.Name
        ' Runs before the field and record checks, so TODAY and NOW are added even when the
        ' object has no fields or the record is not found.
        SetupDefaultParameters(mycurrentuser)
        ' The list of names is used only for this emptiness test. The loop below walks
        ' myObject.Fields again.
        If fieldList.Count > 0 Then
            Dim myObjects As New Bals.Objects(_connectionString, _currentuserID)
            Dim row As DataRow = myObjects.GetObjectRecordByID(objectID, recordID)
            If Not row Is Nothing Then
                ' The link is built by joining StartURL straight to the relative page path
                ' with no separator added, so StartURL must supply any trailing slash. Both
                ' GUIDs are lower-cased.
                If Not _params.ContainsKey("{#" & objectAlias & ".DetailViewURL#}") Then _params.Add("{#" & objectAlias & ".DetailViewURL#}", _Core__StartURL & "pages/detailview.aspx?obj=" & LCase(myObject.GuID) & "&id=" & LCase(row("GuID").ToString))
                For Each fld As Bals.Field In myObject.Fields
                    ' A token already present is left unchanged, so values set earlier by the
                    ' caller, or by an earlier call with the same alias, take priority.
                    If Not _params.ContainsKey("{#" & objectAlias & "." & fld.Name & "#}") Then
                        ' Starts as the column's plain text. The row needs a column named
                        ' exactly like each field, or the indexer throws.
                        Dim value As Object = row(fld.Name).ToString
                        If fld.FieldTypeID = FieldTypes.DateTime Then
                            ' Date-time fields are converted from the column's text to the
                            ' user's local time and reformatted in the user's locale, the same
                            ' way TODAY and NOW are built.
                            value = mycurrentuser.GetLocaleDateTimeString(mycurrentuser.GetLocalDateTime(row(fld.Name).ToString))
                        ElseIf fld.FieldTypeID = FieldTypes.TextRich Then
                            ' Rich-text and long-text fields both go through
                            ' Tools.ParseHTMLString in Text mode, so the stored markup is
                            ' converted to plain text before it is put into the template.
                            value = Tools.ParseHTMLString(row(fld.Name).ToString, Tools.StringType.Text)
                        ElseIf fld.FieldTypeID = FieldTypes.TextLong Then
                            value = Tools.ParseHTMLString(row(fld.Name).ToString, Tools.StringType.Text)
                        End If
                        ' Guards against a helper returning Nothing, so the ToString call
                        ' below always has a value to work on.
                        If value Is Nothing Then value = ""

                        _params.Add("{#" & objectAlias & "." & fld.Name & "#}", value.ToString)
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' A duplicate key is silently ignored rather than replacing the value. To change a value,
    ''' call RemoveParameter first.
    ''' </summary>
    Public Sub AddParameter(ByVal key As String, ByVal value As String)
        If Not _params.ContainsKey(key) Then _params.Add(key, value)
    End Sub

    ''' <summary>
    ''' Hashtable.Remove does nothing when the key is absent, so this can be called freely.
    ''' </summary>
    Public Sub RemoveParameter(ByVal key As String)
        _params.Remove(key)
    End Sub

    ''' <summary>
    ''' Also drops TODAY, NOW and any object tokens. The parsed subject and body are not reset,
    ''' so text that was already replaced stays replaced.
    ''' </summary>
    Public Sub ClearParameters()
        _params.Clear()
    End Sub

    ''' <summary>
    ''' Each token is replaced in turn in the already parsed text, so calling this again after
    ''' adding parameters builds on the previous result. Hashtable key order is unspecified, so
    ''' when one token's value contains another token, whether that inner token also gets
    ''' replaced depends on the enumeration order.
    ''' </summary>
    Public Sub ParseTemplate()
        For Each key As String In _params.Keys
            _parsedSubject = Tools.ReplaceString(_parsedSubject, key, _params(key))
            _parsedBody = Tools.ReplaceString(_parsedBody, key, _params(key))
        Next
    End Sub

End Class
