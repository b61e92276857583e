Imports System.Data.SqlClient
Imports Core.Enums
Imports Core.Libraries

''' <summary>
''' Holds one section of a detail view. Built with an id, it loads itself from the database at once;
''' built without one, it starts with default values.
''' </summary>
Public Class DetailViewSection
    Inherits BaseBal

    'local variable(s) to hold property value(s)
    Private _connection As New SqlConnection
    ''' <summary>
    ''' Kept so that OnLoad can create its DetailViewSections helper with the same connection string
    ''' and user.
    ''' </summary>
    Private _connectionString As String = ""
    Private _currentuserID As Integer = 0

    ''' <summary>
    ''' ID stays 0 for a new section and is reset to 0 when loading finds no row, so ID &gt; 0 shows
    ''' that the object holds a stored record.
    ''' </summary>
    Private _ID As Integer = 0
    Private _guID As String = ""
    Private _name As String = ""
    Private _description As String = ""
    Private _ownerID As Integer = 0
    Private _createdByID As Integer = 0
    Private _lastModifiedByID As Integer = 0
    ''' <summary>
    ''' Both dates start at the time of construction in UTC and are replaced only when a loaded row
    ''' has non-null values.
    ''' </summary>
    Private _createdDate As Date = Date.UtcNow
    Private _lastModifiedDate As Date = Date.UtcNow
    Private _isActive As Boolean = False
    Private _isDeleted As Boolean = False
    Private _label As String = ""
    Private _detailViewID As Integer = 0
    Private _order As Integer = 0
    Private _orderFlow As String = ""
    ''' <summary>
    ''' A new section defaults to two columns with its header shown.
    ''' </summary>
    Private _numberOfColumns As Integer = 2
    Private _headerVisible As Boolean = True
    ''' <summary>
    ''' These name and label values have no setters and are filled only by OnLoad from the loaded
    ''' row.
    ''' </summary>
    Private _detailView__Name As String = ""
    Private _detailView__Label As String = ""
    Private _owner__Name As String = ""
    Private _createdBy__Name As String = ""
    Private _lastModifiedBy__Name As String = ""


    ''' <summary>
    ''' Assigning to the property name inside Get sets the value returned, the VB idiom used by most
    ''' getters in this class.
    ''' </summary>
    Public ReadOnly Property ID() As Integer
        Get
            ID = Me._ID
        End Get
    End Property
    Public ReadOnly Property GuID() As String
        Get
            GuID = Me._guID
        End Get
    End Property

    Public Property Name() As String
        Get
            Name = Me._name
        End Get
        Set(value As String)
            Me._name = value
        End Set
    End Property
    Public Property Description() As String
        Get
            Description = Me._description
        End Get
        Set(value As String)
            Me._description = value
        End Set
    End Property
    Public Property OwnerID() As Integer
        Get
            OwnerID = Me._ownerID
        End Get
        Set(value As Integer)
            Me._ownerID = value
        End Set
    End Property
    ''' <summary>
    ''' The creator, modifier, date and deleted values have no setters; only OnLoad fills them.
    ''' </summary>
    Public ReadOnly Property CreatedByID() As Integer
        Get
            CreatedByID = Me._createdByID
        End Get
    End Property
    Public ReadOnly Property LastModifiedByID() As Integer
        Get
            LastModifiedByID = Me._lastModifiedByID
        End Get
    End Property
    Public ReadOnly Property CreatedDate() As Date
        Get
            CreatedDate = Me._createdDate
        End Get
    End Property
    Public ReadOnly Property LastModifiedDate() As Date
        Get
            LastModifiedDate = Me._lastModifiedDate
        End Get
    End Property
    Public Property IsActive() As Boolean
        Get
            IsActive = Me._isActive
        End Get
        Set(value As Boolean)
            Me._isActive = value
        End Set
    End Property
    Public ReadOnly Property IsDeleted() As Boolean
        Get
            IsDeleted = Me._isDeleted
        End Get
    End Property
    Public Property Label() As String
        Get
            Label = Me._label
        End Get
        Set(value As String)
            Me._label = value
        End Set
    End Property
    Public Property DetailViewID() As Integer
        Get
            DetailViewID = Me._detailViewID
        End Get
        Set(value As Integer)
            Me._detailViewID = value
        End Set
    End Property
    Public Property Order() As Integer
        Get
            Order = Me._order
        End Get
        Set(value As Integer)
            Me._order = value
        End Set
    End Property
    Public Property OrderFlow() As String
        Get
            ' VB identifiers are not case-sensitive, so _orderflow here is the _orderFlow field
            ' declared above.
            OrderFlow = Me._orderflow
        End Get
        Set(value As String)
            Me._orderflow = value
        End Set
    End Property
    Public Property NumberOfColumns() As Integer
        Get
            Return Me._numberOfColumns
        End Get
        Set(value As Integer)
            Me._numberOfColumns = value
        End Set
    End Property
    Public Property HeaderVisible() As Boolean
        Get
            Return Me._headerVisible
        End Get
        Set(value As Boolean)
            Me._headerVisible = value
        End Set
    End Property
    Public ReadOnly Property DetailView__Name() As String
        Get
            DetailView__Name = Me._detailView__Name
        End Get
    End Property
    Public ReadOnly Property DetailView__Label() As String
        Get
            DetailView__Label = Me._detailView__Label
        End Get
    End Property

    Public ReadOnly Property Owner__Name() As String
        Get
            Owner__Name = Me._owner__Name
        End Get
    End Property
    Public ReadOnly Property CreatedBy__Name() As String
        Get
            CreatedBy__Name = Me._createdBy__Name
        End Get
    End Property
    Public ReadOnly Property LastModifiedBy__Name() As String
        Get
            LastModifiedBy__Name = Me._lastModifiedBy__Name
        End Get
    End Property

    Public Sub New(ByVal connectionString As String, ByVal currentuserID As Integer)

        Me._connection = New SqlConnection(connectionString)
        Me._connectionString = connectionString
        Me._currentuserID = currentuserID
    End Sub
    ''' <summary>
    ''' ID is set before OnLoad runs because OnLoad uses it to fetch the row.
    ''' </summary>
    Public Sub New(ByVal ID As Integer, ByVal connectionString As String, ByVal currentuserID As Integer)

        Me._connection = New SqlConnection(connectionString)
        Me._connectionString = connectionString
        Me._currentuserID = currentuserID
        Me._ID = ID

        Me.OnLoad()
    End Sub

    ''' <summary>
    ''' Copies one row into the fields. When no row comes back, ID is reset to 0 and every other
    ''' field keeps its default.
    ''' </summary>
    Private Sub OnLoad()

        Dim _detailView As New DetailViewSections(Me._connectionString, Me._currentuserID)
        Dim _detailViewRow As DataRow = _detailView.GetDetailViewSection(Me._ID)

        If Not _detailViewRow Is Nothing Then
            ' Text columns pass through ToString and Trim, so a DBNull becomes an empty string and
            ' surrounding spaces are removed.
            Me._guID = Trim(_detailViewRow("guID").ToString)
            Me._name = Trim(_detailViewRow("name").ToString)
            Me._description = Trim(_detailViewRow("description").ToString)
            ' IsNumeric returns False for DBNull, so a null id column keeps its default of 0
            ' instead of failing the conversion.
            If IsNumeric(_detailViewRow("ownerID")) Then Me._ownerID = _detailViewRow("ownerID")
            If IsNumeric(_detailViewRow("createdByID")) Then Me._createdByID = _detailViewRow("createdByID")
            If IsNumeric(_detailViewRow("lastModifiedByID")) Then Me._lastModifiedByID = _detailViewRow("lastModifiedByID")
            ' Dates and flags are read only when they are not DBNull, so null columns keep the
            ' defaults set above.
            If Not IsDBNull(_detailViewRow("createdDate")) Then Me._createdDate = _detailViewRow("createdDate")
            If Not IsDBNull(_detailViewRow("lastModifiedDate")) Then Me._lastModifiedDate = _detailViewRow("lastModifiedDate")
            If Not IsDBNull(_detailViewRow("isActive")) Then Me._isActive = _detailViewRow("isActive")
            If Not IsDBNull(_detailViewRow("isDeleted")) Then Me._isDeleted = _detailViewRow("isDeleted")
            Me._label = Trim(_detailViewRow("label").ToString)
            If IsNumeric(_detailViewRow("detailViewID")) Then Me._detailViewID = _detailViewRow("detailViewID")
            If IsNumeric(_detailViewRow("order")) Then Me._order = _detailViewRow("order")
            Me._orderflow = Trim(_detailViewRow("orderFlow").ToString)
            ' A null numberOfColumns leaves the default of 2, and a null headerVisible just below
            ' leaves True.
            If IsNumeric(_detailViewRow("numberOfColumns")) Then Me._numberOfColumns = _detailViewRow("numberOfColumns")
            If Not IsDBNull(_detailViewRow("headerVisible")) Then Me._headerVisible = _detailViewRow("headerVisible")
            Me._detailView__Name = Trim(_detailViewRow("detailView__Name").ToString)
            Me._detailView__Label = Trim(_detailViewRow("detailView__Label").ToString)
            Me._owner__Name = Trim(_detailViewRow("owner__Name").ToString)
            Me._createdBy__Name = Trim(_detailViewRow("createdBy__Name").ToString)
            Me._lastModifiedBy__Name = Trim(_detailViewRow("lastModifiedBy__Name").ToString)
        Else
            Me._ID = 0
        End If

    End Sub

End Class
