''' <summary>
''' Holds one API job setup record in memory. The ID constructor fills the fields from
''' APIJobSetups.GetAPIJobSetup. The other constructor leaves the defaults in place for a new
''' record that APIJobSetups.InsertAPIJobSetup will write.
''' </summary>
Public Class APIJobSetup
    Inherits Libraries.BaseBal

    ''' <summary>
    ''' This class never opens the connection; loading goes through an APIJobSetups instance
    ''' instead.
    ''' </summary>
    Private _connection As New SqlClient.SqlConnection
    Private _connectionString As String = ""
    Private _currentuserID As Integer = 0

    ''' <summary>
    ''' The ID stays 0 for a new instance and is reset to 0 when the requested ID is not found,
    ''' so ID &gt; 0 means the record was loaded.
    ''' </summary>
    Private _ID As Integer = 0
    Public ReadOnly Property ID() As Integer
        Get
            Return _ID
        End Get
    End Property
    ''' <summary>
    ''' GuID, the creator and modifier IDs, the dates and IsDeleted are read-only and are set
    ''' only by OnLoad.
    ''' </summary>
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
    ''' <summary>
    ''' InsertAPIJobSetup ignores this value and stores the current user as owner.
    ''' UpdateAPIJobSetup sends it only when it is above 0.
    ''' </summary>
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
    ''' The default is the UTC time at which the instance was built. It is replaced only when a
    ''' stored non-null value is loaded.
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
    ''' <summary>
    ''' New instances start inactive. UpdateAPIJobSetup writes this flag as 1 or 0, but
    ''' InsertAPIJobSetup does not send it.
    ''' </summary>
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
    Private _label As String = ""
    Public Property Label() As String
        Get
            Return _label
        End Get
        Set(ByVal value As String)
            _label = value
        End Set
    End Property
    Private _apiJobTypeID As Integer = 0
    Public Property APIJobTypeID() As Integer
        Get
            Return _apiJobTypeID
        End Get
        Set(ByVal value As Integer)
            _apiJobTypeID = value
        End Set
    End Property
    ''' <summary>
    ''' The double-underscore fields hold display values joined from the related job type and
    ''' users. They are read-only and filled only by OnLoad.
    ''' </summary>
    Private _apiJobType__GuID As String = ""
    Public ReadOnly Property APIJobType__GuID() As String
        Get
            Return _apiJobType__GuID
        End Get
    End Property
    Private _apiJobType__Name As String = ""
    Public ReadOnly Property APIJobType__Name() As String
        Get
            Return _apiJobType__Name
        End Get
    End Property
    Private _apiJobType__Label As String = ""
    Public ReadOnly Property APIJobType__Label() As String
        Get
            Return _apiJobType__Label
        End Get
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

#Region "Constructors"

    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <param name="connectionString">The connection string to the database</param>
    ''' <param name="currentuserID">The ID of the currently logged in user (use 0 if not logged in)</param>
    Public Sub New(ByVal connectionString As String, ByVal currentuserID As Integer)
        _connection = New SqlClient.SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID
    End Sub

    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <param name="ID">The ID of the APIJobSetup to retrieve.</param>
    ''' <param name="connectionString">The connection string to the database</param>
    ''' <param name="currentuserID">The ID of the currently logged in user (use 0 if not logged in)</param>
    Public Sub New(ByVal ID As Integer, ByVal connectionString As String, ByVal currentuserID As Integer)
        _connection = New SqlClient.SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID
        ' The ID must be set before OnLoad, because OnLoad looks the record up by it.
        _ID = ID
        OnLoad()
    End Sub

#End Region

#Region "Load"

    Private Sub OnLoad()
        Dim row As DataRow
        ' A separate APIJobSetups is created with the same connection string and user, so the
        ' record is read through the same GetObjectRecords path as other lookups.
        Dim apiJobSetups As New APIJobSetups(_connectionString, _currentuserID)
        row = apiJobSetups.GetAPIJobSetup(_ID)
        If Not (row Is Nothing) Then
            ' Trim(...ToString) turns DBNull into an empty string, so text fields never hold
            ' Nothing after loading.
            _guID = Trim(row("guID").ToString)
            _name = Trim(row("name").ToString)
            _description = Trim(row("description").ToString)
            ' IsNumeric is False for DBNull, so a null ID column leaves the field at 0 instead
            ' of failing the assignment.
            If IsNumeric(row("ownerID")) Then _ownerID = row("ownerID")
            If IsNumeric(row("createdByID")) Then _createdByID = row("createdByID")
            If IsNumeric(row("lastModifiedByID")) Then _lastModifiedByID = row("lastModifiedByID")
            ' Null dates and flags are skipped and keep their defaults: the construction time
            ' for dates and False for flags.
            If Not IsDBNull(row("createdDate")) Then _createdDate = row("createdDate")
            If Not IsDBNull(row("lastModifiedDate")) Then _lastModifiedDate = row("lastModifiedDate")
            If Not IsDBNull(row("isActive")) Then _isActive = row("isActive")
            If Not IsDBNull(row("isDeleted")) Then _isDeleted = row("isDeleted")
            _label = Trim(row("label").ToString)
            If IsNumeric(row("apiJobTypeID")) Then _apiJobTypeID = row("apiJobTypeID")
            _apiJobType__GuID = Trim(row("apiJobType__GuID").ToString)
            _apiJobType__Name = Trim(row("apiJobType__Name").ToString)
            _apiJobType__Label = Trim(row("apiJobType__Label").ToString)
            _owner__Name = Trim(row("owner__Name").ToString)
            _createdBy__Name = Trim(row("createdBy__Name").ToString)
            _lastModifiedBy__Name = Trim(row("lastModifiedBy__Name").ToString)
        Else
            ' When no row comes back, only the ID is reset to 0; every other field keeps its
            ' default.
            _ID = 0
        End If
    End Sub

#End Region

End Class
