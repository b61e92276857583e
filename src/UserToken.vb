Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports Core.Libraries

''' <summary>
''' Holds one user token record in memory: the linked user, token type, token string and
''' days-to-expire, plus audit columns and the display names of the owner, creator and last
''' modifier. The constructor that takes an ID loads the record at once. It asks
''' UserTokens.GetUserToken for the matching row and copies each column into the private fields. The
''' other constructor leaves every field at its default, so a new token can be filled in through the
''' writable properties and passed to UserTokens.InsertUserToken. Audit values and joined names are
''' read-only here; they change only when the object is reloaded after UserTokens writes to the
''' database.
''' </summary>
Public Class UserToken
    Inherits BaseBal


#Region "Private Field Members"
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
    ''' Defaults to the UTC time when the object is built, so an unsaved or unloaded token reports
    ''' that moment; OnLoad overwrites it only when the column is not null.
    ''' </summary>
    Private _createdDate As Date = Date.UtcNow
    Private _lastModifiedDate As Date = Date.UtcNow
    Private _isActive As Boolean = 0
    Private _isDeleted As Boolean = 0
    Private _userID As Integer = 0
    Private _type As String = ""
    Private _token As String = ""
    ''' <summary>
    ''' Defaults to 1, so a token inserted without setting NumberOfDaysToExpire is stored with a
    ''' one-day value.
    ''' </summary>
    Private _numberOfDaysToExpire As Integer = 1
    ''' <summary>
    ''' These display names come from the loaded row only; the insert and update statements in
    ''' UserTokens never write them.
    ''' </summary>
    Private _owner__Name As String = ""
    Private _createdBy__Name As String = ""
    Private _lastModifiedBy__Name As String = ""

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

    ''' <summary>
    ''' CreatedByID, LastModifiedByID and the two dates are read-only because UserTokens sets them
    ''' from the current user and Date.UtcNow rather than from this object.
    ''' </summary>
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

    ''' <summary>
    ''' UserTokens writes a value of 0 or less as a database null on both insert and update, so 0
    ''' means no linked user.
    ''' </summary>
    Public Property UserID() As Integer
        Get
            Return _userID

        End Get
        Set(ByVal value As Integer)
            _userID = value
        End Set
    End Property

    Public Property Type() As String
        Get
            Return _type

        End Get
        Set(ByVal value As String)
            _type = value
        End Set
    End Property

    Public Property Token() As String
        Get
            Return _token

        End Get
        Set(ByVal value As String)
            _token = value
        End Set
    End Property

    Public Property NumberOfDaysToExpire() As Integer
        Get
            Return _numberOfDaysToExpire

        End Get
        Set(ByVal value As Integer)
            _numberOfDaysToExpire = value
        End Set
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
    ''' Leaves ID at 0 and loads nothing; use this constructor for a token that is about to be
    ''' inserted.
    ''' </summary>
    Public Sub New(connectionString As String, currentuserID As Integer)

        _connection = New SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID

    End Sub

    ''' <summary>
    ''' Runs OnLoad at once, which uses a separate UserTokens with the same connection string and
    ''' user; if no row has this ID, ID is reset to 0, so callers can test ID &gt; 0 to know whether
    ''' the load found the record.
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
        Dim usertokens As New UserTokens(_connectionString, _currentuserID)
        ' Returns the first row of the filtered record set, or Nothing when no row matches.
        Dim ousertoken As DataRow = usertokens.GetUserToken(Me._ID)

        If Not ousertoken Is Nothing Then
            ' ToString runs before Trim, so a null text column becomes an empty string instead of
            ' raising an error.
            Me._guID = Trim(ousertoken("guID").ToString())
            Me._name = Trim(ousertoken("name").ToString())
            Me._description = Trim(ousertoken("description").ToString())
            ' Numeric columns are copied only when IsNumeric passes, so a null keeps the field
            ' default; for example, a null ownerID leaves OwnerID at 0.
            If IsNumeric(ousertoken("ownerID")) Then Me._ownerID = CInt(ousertoken("ownerID"))
            If IsNumeric(ousertoken("createdByID")) Then Me._createdByID = CInt(ousertoken("createdByID"))
            If IsNumeric(ousertoken("lastModifiedByID")) Then Me._lastModifiedByID = CInt(ousertoken("lastModifiedByID"))
            ' Dates and flags are guarded with IsDBNull, so a null createdDate keeps the
            ' construction-time UtcNow value.
            If Not IsDBNull(ousertoken("createdDate")) Then Me._createdDate = CDate(ousertoken("createdDate"))
            If Not IsDBNull(ousertoken("lastModifiedDate")) Then Me._lastModifiedDate = CDate(ousertoken("lastModifiedDate"))
            If Not IsDBNull(ousertoken("isActive")) Then Me._isActive = CBool(ousertoken("isActive"))
            If Not IsDBNull(ousertoken("isDeleted")) Then Me._isDeleted = CBool(ousertoken("isDeleted"))
            If IsNumeric(ousertoken("userID")) Then Me._userID = CInt(ousertoken("userID"))
            Me._type = Trim(ousertoken("type").ToString())
            Me._token = Trim(ousertoken("token").ToString())
            ' A null expiry leaves the default of 1 in place.
            If IsNumeric(ousertoken("numberOfDaysToExpire")) Then Me._numberOfDaysToExpire = CInt(ousertoken("numberOfDaysToExpire"))
            Me._owner__Name = Trim(ousertoken("owner__Name").ToString())
            Me._createdBy__Name = Trim(ousertoken("createdBy__Name").ToString())
            Me._lastModifiedBy__Name = Trim(ousertoken("lastModifiedBy__Name").ToString())
        Else
            ' Marks the object as not found; every other field keeps its default.
            Me._ID = 0
        End If
    End Sub

#End Region

End Class
