Imports System.Data.SqlClient
Imports System.Web.HttpContext

''' <summary>
''' Business object for one time zone record. The ID constructor fills its fields from the row that
''' TimeZones.GetTimeZone returns. TimeZones.InsertTimeZone and UpdateTimeZone read its public
''' properties back when saving.
''' </summary>
Public Class [TimeZone]
    Inherits Libraries.BaseBal
    ''' <summary>
    ''' Builds an empty instance with ID 0 and every field at its declared default. Fill it and pass
    ''' it to TimeZones.InsertTimeZone, which ignores ID and takes the new key from SCOPE_IDENTITY.
    ''' </summary>
    Public Sub New(connectionString As String, currentuserID As Integer)
        ' This class never opens the connection. Loading goes through a separate TimeZones
        ' instance built from _connectionString and _currentuserID, so both must be set before
        ' OnLoad runs.
        _connection = New SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID
    End Sub
    ''' <summary>
    ''' Loads an existing record. _ID must be assigned before OnLoad because OnLoad queries by it.
    ''' If no row matches, ID reads 0 afterwards, so callers can test ID &gt; 0 to tell a found
    ''' record from a missing one.
    ''' </summary>
    Public Sub New(ID As Integer, connectionString As String, currentuserID As Integer)
        _connection = New SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID

        _ID = ID
        OnLoad()
    End Sub
    ''' <summary>
    ''' The field initializer creates a connection with no connection string, and each constructor
    ''' replaces it before it could be used.
    ''' </summary>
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
    ''' Defaults to the moment of construction in UTC. An unsaved instance, or a row whose
    ''' createdDate is NULL, reports that time rather than DateTime.MinValue.
    ''' </summary>
    Private _createdDate As DateTime = DateTime.UtcNow
    Public ReadOnly Property CreatedDate() As DateTime
        Get
            Return _createdDate
        End Get
    End Property
    Private _lastModifiedDate As DateTime = DateTime.UtcNow
    Public ReadOnly Property LastModifiedDate() As DateTime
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
    Private _organizationID As Integer = 0
    Public Property OrganizationID() As Integer
        Get
            Return _organizationID
        End Get
        Set(ByVal value As Integer)
            _organizationID = value
        End Set
    End Property
    ''' <summary>
    ''' TimeZones.GetOrganizationTimeZoneIDByArea matches this value against an area's
    ''' timezoneoffset within the same organization. It therefore decides which area lookups resolve
    ''' to this record.
    ''' </summary>
    Private _offset As Double = 0
    Public Property Offset() As Double
        Get
            Return _offset
        End Get
        Set(ByVal value As Double)
            _offset = value
        End Set
    End Property
    ''' <summary>
    ''' The double-underscore names mirror joined view columns such as organization__Name. They are
    ''' read-only because they describe related rows and are never written back by TimeZones.
    ''' </summary>
    Private _organization__Name As String = ""
    Public ReadOnly Property Organization__Name() As String
        Get
            Return _organization__Name
        End Get
    End Property
    Private _organization__Code As String = ""
    Public ReadOnly Property Organization__Code() As String
        Get
            Return _organization__Code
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
    Private _daylightSavingTimeDates As New List(Of TimeZones.DaylightSavingTimeDate)
    ''' <summary>
    ''' Reads one view row via TimeZones.GetTimeZone. Text columns go through ToString and Trim, so
    ''' a DBNull becomes an empty string instead of throwing.
    ''' </summary>
    Private Sub OnLoad()
        Dim timezones As New TimeZones(_connectionString, _currentuserID)
        Dim timezoneData As DataRow = timezones.GetTimeZone(_ID)
        If timezoneData IsNot Nothing Then
            _guID = Trim(timezoneData.Item("guID").ToString)
            _name = Trim(timezoneData.Item("name").ToString)
            _description = Trim(timezoneData.Item("description").ToString)
            ' IsNumeric guards the integer columns. A DBNull fails the test and the field keeps 0;
            ' otherwise Visual Basic's implicit conversion assigns the value.
            If IsNumeric(timezoneData.Item("ownerID")) Then _ownerID = timezoneData.Item("ownerID")
            If IsNumeric(timezoneData.Item("createdByID")) Then _createdByID = timezoneData.Item("createdByID")
            If IsNumeric(timezoneData.Item("lastModifiedByID")) Then _lastModifiedByID = timezoneData.Item("lastModifiedByID")
            ' Date and Boolean columns use IsDBNull instead, so a NULL leaves the defaults of
            ' current UTC time and False.
            If Not IsDBNull(timezoneData.Item("createdDate")) Then _createdDate = timezoneData.Item("createdDate")
            If Not IsDBNull(timezoneData.Item("lastModifiedDate")) Then _lastModifiedDate = timezoneData.Item("lastModifiedDate")
            If Not IsDBNull(timezoneData.Item("isActive")) Then _isActive = timezoneData.Item("isActive")
            If Not IsDBNull(timezoneData.Item("isDeleted")) Then _isDeleted = timezoneData.Item("isDeleted")
            If IsNumeric(timezoneData.Item("organizationID")) Then _organizationID = timezoneData.Item("organizationID")
            If IsNumeric(timezoneData.Item("offset")) Then _offset = timezoneData.Item("offset")
            _organization__Name = Trim(timezoneData.Item("organization__Name").ToString)
            _organization__Code = Trim(timezoneData.Item("organization__Code").ToString)
            _owner__Name = Trim(timezoneData.Item("owner__Name").ToString)
            _createdBy__Name = Trim(timezoneData.Item("createdBy__Name").ToString)
            _lastModifiedBy__Name = Trim(timezoneData.Item("lastModifiedBy__Name").ToString)
        Else
            ' Resets the ID so that a record that was not found looks like a new, unsaved one;
            ' every other field keeps its default.
            _ID = 0
        End If
    End Sub
End Class
