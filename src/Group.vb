Imports System.Data
Imports Core.Libraries
Imports System.Data.SqlClient
''' <summary>
''' Holds one group's details. The constructor that takes an ID fills them from the database, and
''' the other constructor leaves the defaults in place.
''' </summary>
Public Class Group
    Inherits BaseBal


    Dim _connection As SqlConnection = New SqlConnection()
    ''' <summary>
    ''' The connection string is passed on to the Groups object that reads the row.
    ''' </summary>
    Dim _connectionString As String = ""
    Dim _currentuserID As Int32 = 0

    Dim _ID As Int32 = 0
    Dim _guID As String = ""
    Dim _name As String = ""
    Dim _description As String = ""
    Dim _ownerID As Int32 = 0
    Dim _createdByID As Int32 = 0
    Dim _lastModifiedByID As Int32 = 0
    ''' <summary>
    ''' Both dates default to the UTC time at which the object was created, so they show that time
    ''' when no row is loaded or the column is NULL.
    ''' </summary>
    Dim _createdDate As DateTime = DateTime.UtcNow
    Dim _lastModifiedDate As DateTime = DateTime.UtcNow
    Dim _isActive As Boolean = False
    Dim _isDeleted As Boolean = False
    Dim _type As String = ""
    Dim _owner__Name As String = ""
    Dim _createdBy__Name As String = ""
    Dim _lastModifiedBy__Name As String = ""

    ''' <summary>
    ''' A value of 0 after the loading constructor means no group with the requested ID was found.
    ''' </summary>
    Public ReadOnly Property ID() As Int32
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
    Public Property OwnerID() As Int32
        Get
            Return _ownerID
        End Get
        Set(ByVal value As Int32)
            _ownerID = value
        End Set
    End Property
    Public ReadOnly Property CreatedByID() As Int32
        Get
            Return _createdByID
        End Get

    End Property
    Public ReadOnly Property LastModifiedByID() As Int32
        Get
            Return _lastModifiedByID
        End Get

    End Property
    Public ReadOnly Property CreatedDate() As DateTime
        Get
            Return _createdDate
        End Get
    End Property
    Public ReadOnly Property LastModifiedDate() As DateTime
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
    Public Property Type() As String
        Get
            Return _type
        End Get
        Set(ByVal value As String)
            _type = value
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

    Public Sub New(ByVal connectionString As String, ByVal currentuserID As Int32)
        _connection = New SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID
    End Sub

    ''' <summary>
    ''' The ID is stored first because OnLoad reads it to select the row.
    ''' </summary>
    Public Sub New(ByVal ID As Int32, ByVal connectionString As String, ByVal currentuserID As Int32)
        _connection = New SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID
        _ID = ID
        OnLoad()
    End Sub


    ''' <summary>
    ''' Copies one row from Groups.GetGroup into the fields. Text columns are trimmed, and a DBNull
    ''' value becomes an empty string through ToString.
    ''' </summary>
    Private Sub OnLoad()
        Dim groupsBal As Groups = New Groups(_connectionString, _currentuserID)
        Dim row As DataRow = groupsBal.GetGroup(_ID)
        If Not row Is Nothing Then
            _guID = Trim(row("guID").ToString)
            _name = Trim(row("name").ToString)
            _description = Trim(row("description").ToString)
            ' ID columns are copied only when numeric, so a NULL leaves the default of 0.
            If IsNumeric(row("ownerID")) Then _ownerID = row("ownerID")
            If IsNumeric(row("createdByID")) Then _createdByID = row("createdByID")
            If IsNumeric(row("lastModifiedByID")) Then _lastModifiedByID = row("lastModifiedByID")
            ' Dates and flags are copied only when they are not NULL, so a NULL keeps the
            ' construction-time date or False.
            If Not IsDBNull(row("createdDate")) Then _createdDate = row("createdDate")
            If Not IsDBNull(row("lastModifiedDate")) Then _lastModifiedDate = row("lastModifiedDate")
            If Not IsDBNull(row("isActive")) Then _isActive = row("isActive")
            If Not IsDBNull(row("isDeleted")) Then _isDeleted = row("isDeleted")
            _type = Trim(row("type").ToString)
            _owner__Name = Trim(row("owner__Name").ToString)
            _createdBy__Name = Trim(row("createdBy__Name").ToString)
            _lastModifiedBy__Name = Trim(row("lastModifiedBy__Name").ToString)
        Else
            ' Resetting the ID marks the instance as not found, while every other field keeps its
            ' default.
            _ID = 0
        End If
    End Sub


End Class
