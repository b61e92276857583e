Imports Core.Libraries

''' <summary>
''' Loads one report by its ID through Reports.GetReport and exposes its columns. These include
''' the report view it points to through ReportViewID and that view's joined GuID, Name and
''' Label. Identity, audit and joined fields are read-only, so only the constructors and OnLoad
''' set them.
''' </summary>
Public Class Report
    Inherits Libraries.BaseBal

    Private _connection As New SqlClient.SqlConnection
    Private _connectionString As String = ""
    ''' <summary>
    ''' Passed on to the Reports instance that OnLoad creates; nothing in this class checks it.
    ''' </summary>
    Private _currentuserID As Integer = 0

#Region "Base Schema"

    ''' <summary>
    ''' Only the ID constructor sets this. OnLoad resets it to 0 when GetReport returns Nothing,
    ''' so ID = 0 after construction signals a missing report.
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
    ''' Starts as the UTC time at construction and is kept when the row's createdDate is DBNull
    ''' or no row is found. The same holds for _lastModifiedDate below.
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

#End Region

    ''' <summary>
    ''' Writable, but changing it does not refresh the ReportView__ properties, which only
    ''' OnLoad fills.
    ''' </summary>
    Private _reportViewID As Integer = 0
    Public Property ReportViewID() As Integer
        Get
            Return _reportViewID
        End Get
        Set(ByVal value As Integer)
            _reportViewID = value
        End Set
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

    Private _category As String = ""
    Public Property Category() As String
        Get
            Return _category
        End Get
        Set(ByVal value As String)
            _category = value
        End Set
    End Property

    Private _pluralLabel As String = ""
    Public Property PluralLabel() As String
        Get
            Return _pluralLabel
        End Get
        Set(ByVal value As String)
            _pluralLabel = value
        End Set
    End Property

    Private _url As String = ""
    Public Property URL() As String
        Get
            Return _url
        End Get
        Set(ByVal value As String)
            _url = value
        End Set
    End Property

    ''' <summary>
    ''' Read from the column named order; it stays 0 when that column is DBNull or not numeric.
    ''' </summary>
    Private _order As Integer = 0
    Public Property Order() As Integer
        Get
            Return _order
        End Get
        Set(ByVal value As Integer)
            _order = value
        End Set
    End Property

#Region "Related Columns"


    ''' <summary>
    ''' These come from the joined reportview__ columns and are empty when the row has DBNull
    ''' there or no report was loaded.
    ''' </summary>
    Private _reportview__GuID As String = ""
    Public ReadOnly Property ReportView__GuID() As String
        Get
            Return _reportview__GuID
        End Get
    End Property
    Private _reportview__Name As String = ""
    Public ReadOnly Property ReportView__Name() As String
        Get
            Return _reportview__Name
        End Get
    End Property
    Private _reportview__Label As String = ""
    Public ReadOnly Property ReportView__Label() As String
        Get
            Return _reportview__Label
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

#End Region

    ''' <summary>
    ''' Builds an instance without any database access; all fields keep their defaults and ID
    ''' stays 0.
    ''' </summary>
    Public Sub New(ByVal connectionString As String, ByVal currentuserID As Integer)
        _connection = New SqlClient.SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID
    End Sub

    ''' <summary>
    ''' The connection string and user ID are stored before OnLoad runs, because OnLoad builds
    ''' its Reports object from them.
    ''' </summary>
    Public Sub New(ByVal ID As Integer, ByVal connectionString As String, ByVal currentuserID As Integer)
        _connection = New SqlClient.SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID
        _ID = ID
        OnLoad()
    End Sub

    ''' <summary>
    ''' Fills the fields from the row GetReport returns and treats Nothing as not found. The row
    ''' must carry every column read below, including label, category, pluralLabel, url, order
    ''' and the reportview__ joins, or the DataRow indexer throws ArgumentException.
    ''' </summary>
    Private Sub OnLoad()

        Dim oReport As Data.DataRow
        Dim oReports As New Reports(_connectionString, _currentuserID)
        oReport = oReports.GetReport(_ID)

        If Not oReport Is Nothing Then
            ' ToString maps DBNull to an empty string and Trim strips surrounding spaces, so
            ' null or padded text columns never raise an error here.
            _guID = Trim(oReport("guID").ToString)
            _name = Trim(oReport("name").ToString)
            _description = Trim(oReport("description").ToString)
            ' IsNumeric is False for DBNull, so null ID columns keep 0. For example, ownerID =
            ' 42 stores 42, while NULL leaves 0.
            If IsNumeric(oReport("ownerID")) Then _ownerID = oReport("ownerID")
            If IsNumeric(oReport("createdByID")) Then _createdByID = oReport("createdByID")
            If IsNumeric(oReport("lastModifiedByID")) Then _lastModifiedByID = oReport("lastModifiedByID")
            If Not IsDBNull(oReport("createdDate")) Then _createdDate = oReport("createdDate")
            If Not IsDBNull(oReport("lastModifiedDate")) Then _lastModifiedDate = oReport("lastModifiedDate")
            If Not IsDBNull(oReport("isActive")) Then _isActive = oReport("isActive")
            If Not IsDBNull(oReport("isDeleted")) Then _isDeleted = oReport("isDeleted")
            ' The same guard applies to reportViewID: a value such as 7 is stored as 7, while
            ' NULL keeps 0.
            If IsNumeric(oReport("reportViewID")) Then _reportViewID = oReport("reportViewID")
            _label = Trim(oReport("label").ToString)
            _category = Trim(oReport("category").ToString)
            _pluralLabel = Trim(oReport("pluralLabel").ToString)
            _url = Trim(oReport("url").ToString)
            If IsNumeric(oReport("order")) Then _order = oReport("order")
            _reportview__GuID = Trim(oReport("reportview__GuID").ToString)
            _reportview__Name = Trim(oReport("reportview__Name").ToString)
            _reportview__Label = Trim(oReport("reportview__Label").ToString)
            _owner__Name = Trim(oReport("owner__Name").ToString)
            _createdBy__Name = Trim(oReport("createdBy__Name").ToString)
            _lastModifiedBy__Name = Trim(oReport("lastModifiedBy__Name").ToString)
        Else
            ' Marks the load as failed; all other fields keep their defaults.
            _ID = 0
        End If
    End Sub


End Class
