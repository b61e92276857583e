Imports System.Data.SqlClient
Imports Core.Libraries

''' <summary>
''' Holds one permission record. It loads the same way as PageOverride but has no object, type or
''' URL fields; the short constructor gives a blank instance with ID 0.
''' </summary>
Public Class Permission
    Inherits BaseBal

#Region "Properties"
    ''' <summary>
    ''' Built from the constructor's connection string, but OnLoad reads through a new Permissions
    ''' instance instead of this connection.
    ''' </summary>
    Private _connection As New SqlConnection
    Private _connectionString As String = ""
    Private _currentuserID As Integer = 0

    Private _ID As Integer = 0
    Private _guID As String = ""
    Private _name As String = ""
    Private _description As String = ""
    Private _ownerID As Integer = 0
    Private _createdByID As Integer = 0
    Private _lastModifiedByID As Integer = 0
    ''' <summary>
    ''' Both dates default to the UTC time this object was constructed, and keep that value if never
    ''' loaded or if the row's date columns are null.
    ''' </summary>
    Private _createdDate As Date = DateTime.UtcNow
    Private _lastModifiedDate As Date = DateTime.UtcNow
    Private _isActive As Boolean = False
    Private _isDeleted As Boolean = False

    Private _owner__Name As String = ""
    Private _createdBy__Name As String = ""
    ''' <summary>
    ''' The display-name fields are read from view columns of the same names and are set only by
    ''' OnLoad.
    ''' </summary>
    Private _lastModifiedBy__Name As String = ""

    ''' <summary>
    ''' ID, GuID and the audit fields have no setters and come only from the loaded row.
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
    ''' Loads at once. If no row matches, ID goes back to 0, so callers test ID &gt; 0 to know the
    ''' load found a record.
    ''' </summary>
    Public Sub New(ID As Integer, connectionString As String, currentuserID As Integer)
        MyBase.New()
        _connection = New SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID

        _ID = ID
        ' Must follow the assignments above, because OnLoad passes the stored connection string
        ' and user to Permissions.
        OnLoad()
    End Sub

    ''' <summary>
    ''' Copies the row from Permissions.GetPermission into the fields, with Nothing meaning no
    ''' match. Text goes through ToString and Trim, so nulls become empty strings; numbers, dates
    ''' and flags are copied only when present, so null columns keep the field defaults.
    ''' </summary>
    Private Sub OnLoad()
        Dim permissionsBal As New Permissions(_connectionString, _currentuserID)
        Dim row As DataRow = permissionsBal.GetPermission(_ID)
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
