Imports System.Data.SqlClient

''' <summary>
''' Holds one object type record. The ID constructor fills every field from the database at once
''' through ObjectTypes.GetObjectType. The other constructor makes no query and leaves all
''' fields at their defaults, with ID 0.
''' </summary>
Public Class ObjectType
    Inherits Libraries.BaseBal
    Private _connection As New SqlConnection
    ''' <summary>
    ''' Passed with _currentuserID to the ObjectTypes instance that OnLoad creates, so the
    ''' lookup runs under the same connection string and user.
    ''' </summary>
    Private _connectionString As String = ""
    Private _currentuserID As Integer = 0

    ''' <summary>
    ''' Set only by the ID constructor and reset to 0 by OnLoad when no row matches, so ID &gt;
    ''' 0 means a record was found.
    ''' </summary>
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
        Set(value As String)
            _name = value
        End Set
    End Property

    Private _description As String = ""
    Public Property Description() As String
        Get
            Return _description
        End Get
        Set(value As String)
            _description = value
        End Set
    End Property

    Private _ownerID As Integer = 0
    Public Property OwnerID() As Integer
        Get
            Return _ownerID
        End Get
        Set(value As Integer)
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
    ''' Defaults to the UTC time at which the object was built. OnLoad replaces it only when the
    ''' row has a non-null createdDate, so a new or unfound object reports its own construction
    ''' time. _lastModifiedDate below behaves the same.
    ''' </summary>
    Private _createdDate As Date = System.DateTime.UtcNow
    Public ReadOnly Property CreatedDate() As Date
        Get
            Return _createdDate
        End Get
    End Property

    Private _lastModifiedDate As Date = System.DateTime.UtcNow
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



    ''' <summary>
    ''' These read-only name fields are filled only from the row columns of the same names, and
    ''' they stay empty when nothing was loaded.
    ''' </summary>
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

    Public Sub New(ByVal connectionString As String, ByVal currentuserID As Integer)
        _connection = New SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID
    End Sub

    ''' <summary>
    ''' Runs a database query during construction. Example: New ObjectType(5, cs, uid) with no
    ''' row 5 yields an object with ID 0 and default fields.
    ''' </summary>
    Public Sub New(ByVal ID As Integer, ByVal connectionString As String, ByVal currentuserID As Integer)
        _connection = New SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID

        _ID = ID
        OnLoad()
    End Sub

    ''' <summary>
    ''' Loads the first row that ObjectTypes.GetObjectType returns for _ID and copies it into
    ''' the fields.
    ''' </summary>
    Private Sub OnLoad()
        Dim objectTypesBal As New ObjectTypes(_connectionString, _currentuserID)
        Dim row As DataRow = objectTypesBal.GetObjectType(_ID)
        If Not row Is Nothing Then
            ' ToString turns a DBNull column into an empty string, so a null text column
            ' becomes "" instead of throwing. Trim removes any padding around the value.
            _guID = Trim(row("guID").ToString())
            _name = Trim(row("name").ToString())
            _description = Trim(row("description").ToString())
            ' DBNull fails IsNumeric, so a null id column leaves the field at 0. A numeric
            ' value is converted to Integer on assignment.
            If IsNumeric(row("ownerID")) Then _ownerID = row("ownerID")
            If IsNumeric(row("createdByID")) Then _createdByID = row("createdByID")
            If IsNumeric(row("lastModifiedByID")) Then _lastModifiedByID = row("lastModifiedByID")
            If Not IsDBNull(row("createdDate")) Then _createdDate = CType(row("createdDate"), Date)
            If Not IsDBNull(row("lastModifiedDate")) Then _lastModifiedDate = CType(row("lastModifiedDate"), Date)
            ' Null flags keep the default False.
            If Not IsDBNull(row("isActive")) Then _isActive = CType(row("isActive"), Boolean)
            If Not IsDBNull(row("isDeleted")) Then _isDeleted = CType(row("isDeleted"), Boolean)
            _owner__Name = Trim(row("owner__Name").ToString())
            _createdBy__Name = Trim(row("createdBy__Name").ToString())
            _lastModifiedBy__Name = Trim(row("lastModifiedBy__Name").ToString())
        Else
            ' Clears the requested ID so callers can tell a missing record from a loaded one.
            _ID = 0
        End If
    End Sub

End Class
