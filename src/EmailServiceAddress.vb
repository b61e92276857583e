Imports System.Data.SqlClient
Imports System.Web
Imports Core.Libraries

''' <summary>
''' Each instance is either an empty record for the caller to fill, from the connection-only
''' constructor, or a snapshot loaded once at construction through
''' EmailServiceAddresses.GetEmailServiceAddress. OnLoad runs only from the ID constructor, so
''' the properties never re-read the database.
''' </summary>
Public Class EmailServiceAddress
    Inherits Libraries.BaseBal

#Region " Members "
    Private _connection As New SqlConnection
    Private _connectionString As String = ""
    Private _currentuserID As Integer = 0
#End Region

#Region " Properties "

    ''' <summary>
    ''' Set only by the loading constructor. OnLoad resets it to 0 when no record is found, so 0
    ''' marks a missing or unloaded address.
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
    ''' Defaults to the UTC time at construction. An unloaded instance, or a row with a null
    ''' date, therefore reports when the object was made rather than a stored date.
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

    Private _category As String = ""
    Public Property Category() As String
        Get
            Return _category
        End Get
        Set(ByVal value As String)
            _category = value
        End Set
    End Property

    ''' <summary>
    ''' Local part of the routing address. It is kept apart from RoutingEmailDomain, and both
    ''' are trimmed when loaded.
    ''' </summary>
    Private _routingEmailLocal As String = ""
    Public Property RoutingEmailLocal() As String
        Get
            Return _routingEmailLocal
        End Get
        Set(ByVal value As String)
            _routingEmailLocal = value
        End Set
    End Property

    Private _routingEmailDomain As String = ""
    Public Property RoutingEmailDomain() As String
        Get
            Return _routingEmailDomain
        End Get
        Set(ByVal value As String)
            _routingEmailDomain = value
        End Set
    End Property


    '' Base Properties.
    Private _owner__Name As String = ""
    ''' <summary>
    ''' Filled only by OnLoad from the owner__Name column, so it stays empty for an instance
    ''' built without an ID.
    ''' </summary>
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

#End Region

#Region " Constructor "
    ''' <summary>
    ''' Leaves every property at its default and reads nothing from the database.
    ''' </summary>
    Public Sub New(ByVal connectionString As String, ByVal currentuserID As Integer)
        MyBase.New()

        '' Create connection.
        _connection = New SqlConnection(connectionString)

        _connectionString = connectionString
        _currentuserID = currentuserID
    End Sub

    ''' <summary>
    ''' Loading happens inside the constructor, so a database error surfaces as an exception
    ''' from New. Check ID afterwards, because 0 means no record matched.
    ''' </summary>
    Public Sub New(ByVal ID As Integer, ByVal connectionString As String, ByVal currentuserID As Integer)
        MyBase.New()

        '' Create connection.
        _connection = New SqlConnection(connectionString)

        _connectionString = connectionString
        _currentuserID = currentuserID

        _ID = ID

        OnLoad()
    End Sub
#End Region

    ''' <summary>
    ''' Reads through a separate EmailServiceAddresses helper built with the same connection
    ''' string and user. Text columns pass through ToString and Trim, so a null becomes an empty
    ''' string. Numeric, date and flag columns are copied only when present, otherwise the field
    ''' defaults remain.
    ''' </summary>
    Private Sub OnLoad()
        Dim record As DataRow

        Dim objectBAL As New EmailServiceAddresses(_connectionString, _currentuserID)

        record = objectBAL.GetEmailServiceAddress(_ID)
        If (Not record Is Nothing) Then
            _guID = Trim(record("guID").ToString)
            _name = Trim(record("name").ToString)
            _description = Trim(record("description").ToString)
            ' IsNumeric rejects a DBNull owner, leaving 0 in place; the same guard applies to
            ' the creator and modifier IDs.
            If (IsNumeric(record("ownerID"))) Then _ownerID = record("ownerID")
            If (IsNumeric(record("createdByID"))) Then _createdByID = record("createdByID")
            If (IsNumeric(record("lastModifiedByID"))) Then _lastModifiedByID = record("lastModifiedByID")
            If (Not IsDBNull(record("createdDate"))) Then _createdDate = record("createdDate")
            If (Not IsDBNull(record("lastModifiedDate"))) Then _lastModifiedDate = record("lastModifiedDate")
            ' The flags are assigned only when not null, so a null isActive or isDeleted reads
            ' as False.
            If (Not IsDBNull(record("isActive"))) Then _isActive = record("isActive")
            If (Not IsDBNull(record("isDeleted"))) Then _isDeleted = record("isDeleted")
            _category = Trim(record("category").ToString)
            _routingEmailLocal = Trim(record("routingEmailLocal").ToString)
            _routingEmailDomain = Trim(record("routingEmailDomain").ToString)
            _owner__Name = Trim(record("owner__Name").ToString)
            _createdBy__Name = Trim(record("createdBy__Name").ToString)
            _lastModifiedBy__Name = Trim(record("lastModifiedBy__Name").ToString)
        Else
            ' Resetting ID to 0 is the only sign that the requested address was not found. All
            ' other fields keep their defaults.
            _ID = 0
        End If
    End Sub
End Class
