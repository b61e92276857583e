Imports System.Data.SqlClient
Imports System.Web
Imports Core.Libraries

''' <summary>
''' Holds one user type record: its name, label, description, parent type, audit columns, and the
''' display names of the parent, owner, creator and last modifier. The constructor that takes an ID
''' loads the record at once through UserTypes.GetUserType and copies each column into the private
''' fields. It resets ID to 0 when no row is found. GetTranslatedLabel looks up the label in a
''' requested language through Translations and keeps the result on the instance. When no
''' translation exists, it falls back to the stored label.
''' </summary>
Public Class UserType

    Inherits BaseBal


#Region "Private Field Members"
    Private _connection As New SqlConnection
    Private _connectionString As String = ""
    Private _currentuserID As Integer = 0
    Private _ID As Integer = 0
    Private _guID As String = ""
    Private _name As String = ""
    Private _label As String = ""
    Private _description As String = ""
    Private _ownerID As Integer = 0
    Private _createdByID As Integer = 0
    Private _lastModifiedByID As Integer = 0
    ''' <summary>
    ''' Starts at the UTC time when the object is built and is replaced only by a non-null
    ''' createdDate in OnLoad.
    ''' </summary>
    Private _createdDate As Date = Date.UtcNow
    Private _lastModifiedDate As Date = Date.UtcNow
    Private _isActive As Boolean = 0
    Private _isDeleted As Boolean = 0
    Private _parentID As Integer = 0
    Private _parent__Name As String = ""
    Private _parent__Label As String = ""
    Private _owner__Name As String = ""
    Private _createdBy__Name As String = ""
    Private _lastModifiedBy__Name As String = ""

    ''' <summary>
    ''' Cache for GetTranslatedLabel; empty means the value has not been worked out yet, and nothing
    ''' clears it once it is set.
    ''' </summary>
    Private _translatedLabel As String = ""
    Private _translatedLanguageID As Integer = 0

#End Region


#Region "Public Properties"

    Public ReadOnly Property ID() As Integer
        Get
            Return _ID
        End Get

    End Property

    Public ReadOnly Property GuID() As String
        Get
            Return _guID
        End Get

    End Property

    Public Property Name() As String
        Get
            Return _name

        End Get
        Set(ByVal value As String)
            _name = value
        End Set
    End Property

    Public Property Label() As String
        Get
            Return _label

        End Get
        Set(ByVal value As String)
            _label = value
        End Set
    End Property

    Public Property Description() As String
        Get
            Return _description

        End Get
        Set(ByVal value As String)
            _description = value
        End Set
    End Property

    Public Property OwnerID() As Integer
        Get
            Return _ownerID

        End Get
        Set(ByVal value As Integer)
            _ownerID = value
        End Set
    End Property

    Public ReadOnly Property CreatedByID() As Integer
        Get
            Return _createdByID
        End Get

    End Property

    Public ReadOnly Property LastModifiedByID() As Integer
        Get
            Return _lastModifiedByID
        End Get

    End Property

    Public ReadOnly Property CreatedDate() As Date
        Get
            Return _createdDate
        End Get

    End Property

    Public ReadOnly Property LastModifiedDate() As Date
        Get
            Return _lastModifiedDate
        End Get

    End Property

    Public Property IsActive() As Boolean
        Get
            Return _isActive

        End Get
        Set(ByVal value As Boolean)
            _isActive = value
        End Set
    End Property

    Public ReadOnly Property IsDeleted() As Boolean
        Get
            Return _isDeleted
        End Get

    End Property

    Public Property ParentID() As Integer
        Get
            Return _parentID

        End Get
        Set(ByVal value As Integer)
            _parentID = value
        End Set
    End Property

    Public ReadOnly Property Parent__Name() As String
        Get
            Return _parent__Name
        End Get

    End Property

    Public ReadOnly Property Parent__Label() As String
        Get
            Return _parent__Label
        End Get

    End Property

    Public ReadOnly Property Owner__Name() As String
        Get
            Return _owner__Name
        End Get

    End Property

    Public ReadOnly Property CreatedBy__Name() As String
        Get
            Return _createdBy__Name
        End Get

    End Property

    Public ReadOnly Property LastModifiedBy__Name() As String
        Get
            Return _lastModifiedBy__Name
        End Get

    End Property

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Loads nothing and leaves ID at 0.
    ''' </summary>
    Public Sub New(connectionString As String, currentuserID As Integer)

        _connection = New SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID

    End Sub

    ''' <summary>
    ''' Calls OnLoad at once; test ID &gt; 0 afterwards to know whether the record was found.
    ''' </summary>
    Public Sub New(ID As Integer, connectionString As String, currentuserID As Integer)

        _connection = New SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID
        Me._ID = ID
        OnLoad()

    End Sub

#End Region

#Region "Private Methods"

    Private Sub OnLoad()
        Dim usertypes As New UserTypes(_connectionString, _currentuserID)
        ' Returns the matching row, or Nothing when no record has this ID.
        Dim ousertype As DataRow = usertypes.GetUserType(Me._ID)

        If Not ousertype Is Nothing Then
            ' ToString runs before Trim, so null text columns become empty strings.
            Me._guID = Trim(ousertype("guID").ToString())
            Me._name = Trim(ousertype("name").ToString())
            Me._label = Trim(ousertype("label").ToString())
            Me._description = Trim(ousertype("description").ToString())
            ' Numeric columns are copied only when IsNumeric passes, so a null keeps the default
            ' of 0.
            If IsNumeric(ousertype("ownerID")) Then Me._ownerID = CInt(ousertype("ownerID"))
            If IsNumeric(ousertype("createdByID")) Then Me._createdByID = CInt(ousertype("createdByID"))
            If IsNumeric(ousertype("lastModifiedByID")) Then Me._lastModifiedByID = CInt(ousertype("lastModifiedByID"))
            If Not IsDBNull(ousertype("createdDate")) Then Me._createdDate = CDate(ousertype("createdDate"))
            If Not IsDBNull(ousertype("lastModifiedDate")) Then Me._lastModifiedDate = CDate(ousertype("lastModifiedDate"))
            If Not IsDBNull(ousertype("isActive")) Then Me._isActive = CBool(ousertype("isActive"))
            If Not IsDBNull(ousertype("isDeleted")) Then Me._isDeleted = CBool(ousertype("isDeleted"))
            ' A null parentID leaves 0, which this class uses to mean no parent.
            If IsNumeric(ousertype("parentID")) Then Me._parentID = CInt(ousertype("parentID"))
            ' The parent's name and label come from the same row rather than from loading the
            ' parent record.
            Me._parent__Name = Trim(ousertype("parent__Name").ToString())
            Me._parent__Label = Trim(ousertype("parent__Label").ToString())
            Me._owner__Name = Trim(ousertype("owner__Name").ToString())
            Me._createdBy__Name = Trim(ousertype("createdBy__Name").ToString())
            Me._lastModifiedBy__Name = Trim(ousertype("lastModifiedBy__Name").ToString())
        Else
            ' Marks the object as not found; every other field keeps its default.
            Me._ID = 0
        End If
    End Sub

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Once a translation is cached, later calls for the same language ID return it. For example,
    ''' a call with language 2 and then one with language 5 return the language-2 and then the
    ''' language-5 label.
    ''' </summary>
    Public Function GetTranslatedLabel(translateToLanguageID As Integer) As String

        ' A cached value that is blank after Trim counts as missing, so a blank result is looked
        ' up again on every call.
        If Len(Trim(_translatedLabel)) = 0 OrElse _translatedLanguageID <> translateToLanguageID Then
            _translatedLanguageID = translateToLanguageID
            ' Seeds the cache with the stored label so that it is returned when the dictionary has
            ' no entry for this ID.
            _translatedLabel = _label

            Dim objectRecordIDs As New List(Of Integer)
            objectRecordIDs.Add(_ID)
            Dim translations As New Translations(_connectionString, _currentuserID)
            ' Requests translations of the UserType object for this one record ID only; the result
            ' is keyed by record ID.
            Dim dictionary As Dictionary(Of Integer, Translations.TranslationLabel) = translations.GetTranslationDictionaryByObjectName(translateToLanguageID, "UserType", objectRecordIDs)
            If dictionary.ContainsKey(_ID) Then
                ' Replaces the seeded label only when a translation for this ID exists.
                _translatedLabel = dictionary.Item(_ID).Label
            End If
        End If

        Return _translatedLabel

    End Function

#End Region


End Class
