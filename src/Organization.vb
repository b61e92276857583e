Imports System.Data.SqlClient

''' <summary>
''' Holds one organization record, including its code. Built with an ID, it loads itself at once
''' through Organizations.GetOrganization. Built without one, it makes no query and keeps its
''' defaults, with ID 0.
''' </summary>
Public Class Organization
    Inherits Libraries.BaseBal

    Private _connection As New SqlConnection
    Private _connectionString As String = ""
    ''' <summary>
    ''' _connectionString and _currentuserID are handed to the Organizations instance that
    ''' OnLoad creates.
    ''' </summary>
    Private _currentuserID As Integer = 0

    ''' <summary>
    ''' Only the ID constructor sets it, and OnLoad resets it to 0 when no row is found.
    ''' Organizations.UpdateOrganization writes to the row with this ID, and
    ''' ValidateOrganization passes it on.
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

    ''' <summary>
    ''' Name, Description and Code are written by both InsertOrganization and
    ''' UpdateOrganization. IsActive is written only by the update, and OwnerID is read only
    ''' there.
    ''' </summary>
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
    ''' Starts as the UTC time of construction and is replaced in OnLoad only by a non-null
    ''' createdDate. The same holds for _lastModifiedDate.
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

    Private _code As String = ""
    Public Property Code() As String
        Get
            Return _code
        End Get
        Set(value As String)
            _code = value
        End Set
    End Property



    ''' <summary>
    ''' Filled only by OnLoad from the columns of the same names, and empty when nothing was
    ''' loaded.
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
    ''' Queries the database inside the constructor. Example: New Organization(12, cs, uid) when
    ''' row 12 is absent returns an object whose ID is 0.
    ''' </summary>
    Public Sub New(ByVal ID As Integer, ByVal connectionString As String, ByVal currentuserID As Integer)
        _connection = New SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID

        _ID = ID
        OnLoad()
    End Sub

    ''' <summary>
    ''' Takes the first row that Organizations.GetOrganization returns for _ID and copies each
    ''' column into its field.
    ''' </summary>
    Private Sub OnLoad()
        Dim organizationsBal As New Organizations(_connectionString, _currentuserID)
        Dim row As DataRow = organizationsBal.GetOrganization(_ID)
        If Not row Is Nothing Then
            ' DBNull.ToString gives an empty string, so a null text column loads as "" rather
            ' than failing. Trim strips surrounding spaces, including padding on fixed-width
            ' columns.
            _guID = Trim(row("guID").ToString())
            _name = Trim(row("name").ToString())
            _description = Trim(row("description").ToString())
            ' A null id fails IsNumeric and leaves 0 in place. A numeric value is converted to
            ' Integer when assigned.
            If IsNumeric(row("ownerID")) Then _ownerID = row("ownerID")
            If IsNumeric(row("createdByID")) Then _createdByID = row("createdByID")
            If IsNumeric(row("lastModifiedByID")) Then _lastModifiedByID = row("lastModifiedByID")
            If Not IsDBNull(row("createdDate")) Then _createdDate = CType(row("createdDate"), Date)
            If Not IsDBNull(row("lastModifiedDate")) Then _lastModifiedDate = CType(row("lastModifiedDate"), Date)
            If Not IsDBNull(row("isActive")) Then _isActive = CType(row("isActive"), Boolean)
            If Not IsDBNull(row("isDeleted")) Then _isDeleted = CType(row("isDeleted"), Boolean)
            ' Code is trimmed like the other text columns, so a value saved back through
            ' UpdateOrganization loses any surrounding spaces.
            _code = Trim(row("code").ToString())
            _owner__Name = Trim(row("owner__Name").ToString())
            _createdBy__Name = Trim(row("createdBy__Name").ToString())
            _lastModifiedBy__Name = Trim(row("lastModifiedBy__Name").ToString())
        Else
            ' An ID of 0 marks the record as not found.
            _ID = 0
        End If
    End Sub

End Class
