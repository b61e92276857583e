Imports Core.Libraries
Imports System.Data.SqlClient
''' <summary>
''' Represents a single ChartType record as an object. The constructor that takes an ID loads the
''' row through ChartTypes.GetChartType and copies each column into a private field, while the
''' two-argument constructor leaves every field at its default. Identity and audit values are
''' read-only and are set only by that load, whereas name, description, owner, active flag, order
''' and setting name can be changed by callers. When the ID matches no row, ID is reset to 0, which
''' is how callers can tell the load found nothing.
''' </summary>
Public Class ChartType
    Inherits BaseBal
#Region "Properties"
    Private _connection As New SqlConnection
    Private _connectionString As String = ""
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
    ''' Both dates default to the UTC time at construction and keep that value when the column is
    ''' DBNull or no row is found.
    ''' </summary>
    Private _createdDate As Date = DateTime.UtcNow
    Public ReadOnly Property CreatedDate() As Date
        Get
            Return _createdDate
        End Get
    End Property

    Private _lastModifiedDate As Date = DateTime.UtcNow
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

    Private _order As Integer = 0
    Public Property Order() As Integer
        Get
            Return _order
        End Get
        Set(ByVal value As Integer)
            _order = value
        End Set
    End Property

    Private _settingName As String = ""
    Public Property SettingName() As String
        Get
            Return _settingName
        End Get
        Set(ByVal value As String)
            _settingName = value
        End Set
    End Property

    ''' <summary>
    ''' The three __Name values are filled only from same-named columns of the loaded row and cannot
    ''' be set by callers.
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

#End Region


    Public Sub New(ByVal connectionString As String, ByVal currentuserID As Integer)
        _connection = New SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID
    End Sub

    ''' <summary>
    ''' Loading happens inside the constructor, so a database query runs each time this overload is
    ''' used.
    ''' </summary>
    Public Sub New(ByVal ID As Integer, ByVal connectionString As String, ByVal currentuserID As Integer)
        _connection = New SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID
        Me._ID = ID
        OnLoad()
    End Sub

    Private Sub OnLoad()
        Dim dr As DataRow
        ' The row comes from a new ChartTypes instance built from the same connection string and
        ' user, not from this object's own connection.
        Dim chartTypesBal As New ChartTypes(_connectionString, _currentuserID)
        dr = chartTypesBal.GetChartType(_ID)
        If Not dr Is Nothing Then
            ' For a DBNull column ToString gives an empty string, so text fields end up as ""
            ' rather than failing, and Trim strips padding.
            _guID = Trim(dr("guID").ToString)
            _name = Trim(dr("name").ToString)
            _description = Trim(dr("description").ToString)
            ' IsNumeric is False for DBNull, so a null owner, creator or modifier leaves the field
            ' at its default of 0.
            If IsNumeric(dr("ownerID")) Then _ownerID = CType(dr("ownerID"), Integer)
            If IsNumeric(dr("createdByID")) Then _createdByID = CType(dr("createdByID"), Integer)
            If IsNumeric(dr("lastModifiedByID")) Then _lastModifiedByID = CType(dr("lastModifiedByID"), Integer)
            If Not IsDBNull(dr("createdDate")) Then _createdDate = CType(dr("createdDate"), Date)
            If Not IsDBNull(dr("lastModifiedDate")) Then _lastModifiedDate = CType(dr("lastModifiedDate"), Date)
            ' Flags and dates are read only when the column is not DBNull; otherwise they keep
            ' their defaults of False and construction time.
            If Not IsDBNull(dr("isActive")) Then _isActive = CType(dr("isActive"), Boolean)
            If Not IsDBNull(dr("isDeleted")) Then _isDeleted = CType(dr("isDeleted"), Boolean)
            If IsNumeric(dr("order")) Then _order = CType(dr("order"), Integer)
            _settingName = Trim(dr("settingName").ToString)
            _owner__Name = Trim(dr("owner__Name").ToString)
            _createdBy__Name = Trim(dr("createdBy__Name").ToString)
            _lastModifiedBy__Name = Trim(dr("lastModifiedBy__Name").ToString)
        Else
            ' A missing row resets the requested ID to 0 and leaves every other field at its
            ' default.
            _ID = 0
        End If
    End Sub


End Class
