Imports System.Data.SqlClient
Imports Core.Libraries

''' <summary>
''' Holds one page override record. The short constructor gives a blank instance with ID 0, and
''' PageOverrides.GetRecord returns one of these when nothing matches. The loading constructor fills
''' the fields from vwPageOverride through OnLoad.
''' </summary>
Public Class PageOverride
    Inherits BaseBal

#Region "Properties"
    ''' <summary>
    ''' This connection is built from the constructor's connection string, but OnLoad does not use
    ''' it; it reads through a new PageOverrides instance, which has its own connection.
    ''' </summary>
    Private _connection As New SqlConnection
    Private _connectionString As String = ""
    ''' <summary>
    ''' ID of the acting user, handed on to PageOverrides when the record is loaded.
    ''' </summary>
    Private _currentuserID As Integer = 0

    Private _ID As Integer = 0
    Private _guID As String = ""
    Private _name As String = ""
    Private _description As String = ""
    Private _ownerID As Integer = 0
    Private _createdByID As Integer = 0
    Private _lastModifiedByID As Integer = 0
    ''' <summary>
    ''' Both dates default to the UTC time this object was constructed. A record that is never
    ''' loaded, or whose row has null dates, reports that moment rather than a stored value.
    ''' </summary>
    Private _createdDate As Date = DateTime.UtcNow
    Private _lastModifiedDate As Date = DateTime.UtcNow
    ''' <summary>
    ''' False until loaded or set; UpdatePageOverride writes this flag as 1 or 0.
    ''' </summary>
    Private _isActive As Boolean = False
    Private _isDeleted As Boolean = False
    ''' <summary>
    ''' Zero means no object link; both insert and update in PageOverrides store NULL for any value
    ''' not above zero.
    ''' </summary>
    Private _objectID As Integer = 0
    Private _type As String = ""
    Private _url As String = ""

    ''' <summary>
    ''' The double-underscore fields hold display values read from view columns of the same names.
    ''' Only OnLoad sets them, and no save statement writes them back.
    ''' </summary>
    Private _object__Name As String = ""
    Private _object__Label As String = ""
    Private _object__PluralLabel As String = ""
    Private _owner__Name As String = ""
    Private _createdBy__Name As String = ""
    Private _lastModifiedBy__Name As String = ""

    ''' <summary>
    ''' ID, GuID and the audit fields have no setters and come only from the loaded row. The insert
    ''' and update statements take the audit user IDs from the current user, not from these
    ''' properties.
    ''' </summary>
    Public ReadOnly Property ID As Integer
        Get
            Return _ID
        End Get
    End Property

    Public ReadOnly Property GuID As String
        Get
            Return _guID
        End Get
    End Property

    Public Property Name As String
        Get
            Return _name
        End Get
        Set(value As String)
            _name = value
        End Set
    End Property

    Public Property Description As String
        Get
            Return _description
        End Get
        Set(value As String)
            _description = value
        End Set
    End Property

    ''' <summary>
    ''' UpdatePageOverride uses this value only when it is above zero; InsertPageOverride always
    ''' stores the current user as owner.
    ''' </summary>
    Public Property OwnerID As Integer
        Get
            Return _ownerID
        End Get
        Set(value As Integer)
            _ownerID = value
        End Set
    End Property

    Public ReadOnly Property CreatedByID As Integer
        Get
            Return _createdByID
        End Get
    End Property

    Public ReadOnly Property LastModifiedByID As Integer
        Get
            Return _lastModifiedByID
        End Get
    End Property

    Public ReadOnly Property CreatedDate As Date
        Get
            Return _createdDate
        End Get
    End Property

    Public ReadOnly Property LastModifiedDate As Date
        Get
            Return _lastModifiedDate
        End Get
    End Property

    Public Property IsActive As Boolean
        Get
            Return _isActive
        End Get
        Set(value As Boolean)
            _isActive = value
        End Set
    End Property

    Public ReadOnly Property IsDeleted As Boolean
        Get
            Return _isDeleted
        End Get
    End Property

    Public Property ObjectID As Integer
        Get
            Return _objectID
        End Get
        Set(value As Integer)
            _objectID = value
        End Set
    End Property

    ''' <summary>
    ''' Together with the linked object's GUID, Type is the lookup key in PageOverrides.GetRecord.
    ''' </summary>
    Public Property Type As String
        Get
            Return _type
        End Get
        Set(value As String)
            _type = value
        End Set
    End Property

    Public Property URL As String
        Get
            Return _url
        End Get
        Set(value As String)
            _url = value
        End Set
    End Property

    Public ReadOnly Property Object__Name As String
        Get
            Return _object__Name
        End Get
    End Property

    Public ReadOnly Property Object__Label As String
        Get
            Return _object__Label
        End Get
    End Property

    Public ReadOnly Property Object__PluralLabel As String
        Get
            Return _object__PluralLabel
        End Get
    End Property

    Public ReadOnly Property Owner__Name As String
        Get
            Return _owner__Name
        End Get
    End Property

    Public ReadOnly Property CreatedBy__Name As String
        Get
            Return _createdBy__Name
        End Get
    End Property

    Public ReadOnly Property LastModifiedBy__Name As String
        Get
            Return _lastModifiedBy__Name
        End Get
    End Property
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Stores the connection details only; no query runs and ID stays 0.
    ''' </summary>
    Public Sub New(connectionString As String, currentuserID As Integer)
        MyBase.New()
        _connection = New SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID
    End Sub

    ''' <summary>
    ''' Loads the record at once. If no row matches, OnLoad resets ID to 0, so callers can test ID
    ''' &gt; 0 to know the load found a record.
    ''' </summary>
    Public Sub New(ID As Integer, connectionString As String, currentuserID As Integer)
        MyBase.New()
        _connection = New SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID

        _ID = ID
        ' Must come after the connection string and user are stored, because OnLoad passes both to
        ' PageOverrides.
        OnLoad()
    End Sub

    ''' <summary>
    ''' Copies one view row into the fields. Text columns go through ToString and Trim, so DBNull
    ''' becomes an empty string. Numeric columns are copied only when IsNumeric passes, and dates
    ''' and flags only when not DBNull, so null columns keep the field defaults.
    ''' </summary>
    Private Sub OnLoad()
        Dim pageOverridesBal As New PageOverrides(_connectionString, _currentuserID)
        Dim row As DataRow = pageOverridesBal.GetPageOverride(_ID)
        If Not row Is Nothing Then
            _guID = Trim(row("guID").ToString)
            _name = Trim(row("name").ToString)
            _description = Trim(row("description").ToString)
            ' For example, a null ownerID fails IsNumeric and leaves _ownerID at 0 instead of
            ' making CInt throw.
            If IsNumeric(row("ownerID")) Then _ownerID = CInt(row("ownerID"))
            If IsNumeric(row("createdByID")) Then _createdByID = CInt(row("createdByID"))
            If IsNumeric(row("lastModifiedByID")) Then _lastModifiedByID = CInt(row("lastModifiedByID"))
            If Not IsDBNull(row("createdDate")) Then _createdDate = CDate(row("createdDate"))
            If Not IsDBNull(row("lastModifiedDate")) Then _lastModifiedDate = CDate(row("lastModifiedDate"))
            If Not IsDBNull(row("isActive")) Then _isActive = CBool(row("isActive"))
            If Not IsDBNull(row("isDeleted")) Then _isDeleted = CBool(row("isDeleted"))
            If IsNumeric(row("objectID")) Then _objectID = CInt(row("objectID"))
            _type = Trim(row("type").ToString)
            _url = Trim(row("url").ToString)
            _object__Name = Trim(row("object__Name").ToString)
            _object__Label = Trim(row("object__Label").ToString)
            _object__PluralLabel = Trim(row("object__PluralLabel").ToString)
            _owner__Name = Trim(row("owner__Name").ToString)
            _createdBy__Name = Trim(row("createdBy__Name").ToString)
            _lastModifiedBy__Name = Trim(row("lastModifiedBy__Name").ToString)
        Else
            ' No matching row: ID goes back to 0 and every other field keeps its default.
            _ID = 0
        End If
    End Sub
#End Region

End Class
