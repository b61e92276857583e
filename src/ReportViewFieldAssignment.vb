Imports System
Imports System.ComponentModel

Imports Core.Libraries

Imports System.Data
Imports System.Data.SqlClient

''' <summary>
''' Holds one report-view field assignment record in memory: which report view and field it
''' links, its aggregate function id, alias, display order and inner-chart flag, plus audit
''' columns for who created and last changed it and when. The constructor that takes an id loads
''' the record at once. It asks a ReportViewChartFieldAssignments instance for the row with that
''' id and copies the row in through LoadDataRow. If no row comes back, ID is reset to 0, which
''' is how a caller can tell the load found nothing. Audit values and the two name columns are
''' read-only and are set only from a loaded row. The editable fields are plain setters that
''' change nothing in the database until the list class's bulk update receives this object.
''' </summary>
Public Class ReportViewFieldAssignment
    Inherits BaseBal

#Region "Properties"

    Private _connection As New SqlConnection
    Private _connectionString As String = ""
    ''' <summary>
    ''' Kept from the constructor and passed on when OnLoad creates the lookup object, so the
    ''' read runs under the same user context.
    ''' </summary>
    Private _currentuserID As Integer = 0

    ''' <summary>
    ''' Stays 0 until a row with a numeric id is loaded, and OnLoad sets it back to 0 when the
    ''' lookup finds nothing; the bulk update uses it as the Where key for this object.
    ''' </summary>
    Private _ID As Integer = 0
    Private _guID As String = ""
    Private _name As String = ""
    Private _description As String = ""
    Private _createdByID As Integer = 0
    Private _lastModifiedByID As Integer = 0
    ''' <summary>
    ''' Both dates default to the UTC time when the object was constructed, and keep that value
    ''' if the loaded row holds NULL in the matching column.
    ''' </summary>
    Private _createdDate As Date = Date.UtcNow
    Private _lastModifiedDate As Date = Date.UtcNow
    Private _isActive As Boolean = False
    Private _isDeleted As Boolean = False
    Private _reportViewID As Integer = 0
    Private _fieldID As Integer = 0
    Private _aggregateFunctionID As Integer = 0
    Private _alias As String = ""
    Private _order As Integer = 0
    Private _showInnerChart As Boolean = False

    ''' <summary>
    ''' Filled from the createdBy__Name and lastModifiedBy__Name columns of the loaded row, so
    ''' any row given to LoadDataRow must supply them; they are never written back.
    ''' </summary>
    Private _createdBy__Name As String = ""
    Private _lastModifiedBy__Name As String = ""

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
    Public Property ReportViewID() As Integer
        Get
            Return _reportViewID
        End Get
        Set(ByVal value As Integer)
            _reportViewID = value
        End Set
    End Property
    Public Property FieldID() As Integer
        Get
            Return _fieldID
        End Get
        Set(ByVal value As Integer)
            _fieldID = value
        End Set
    End Property
    Public Property AggregateFunctionID() As Integer
        Get
            Return _aggregateFunctionID
        End Get
        Set(ByVal value As Integer)
            _aggregateFunctionID = value
        End Set
    End Property
    Public Property [Alias]() As String
        Get
            Return _alias
        End Get
        Set(ByVal value As String)
            _alias = value
        End Set
    End Property
    Public Property Order() As Integer
        Get
            Return _order
        End Get
        Set(ByVal value As Integer)
            _order = value
        End Set
    End Property
    Public Property ShowInnerChart() As Boolean
        Get
            Return _showInnerChart
        End Get
        Set(ByVal value As Boolean)
            _showInnerChart = value
        End Set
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

#Region "Constructor"

    ''' <summary>
    ''' Builds an empty object with ID 0 and no database access; callers fill it through the
    ''' setters or LoadDataRow.
    ''' </summary>
    Public Sub New(ByVal connectionString As String, ByVal currentuserID As Integer)
        MyBase.New()
        _connection = New SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID
    End Sub

    ''' <summary>
    ''' Loads immediately, so the database is read inside the constructor and any failure of
    ''' that read surfaces from New.
    ''' </summary>
    Public Sub New(ByVal ID As Integer, ByVal connectionString As String, ByVal currentuserID As Integer)
        MyBase.New()

        _connection = New SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID
        _ID = ID

        'Load ReportViewFieldAssignment record
        OnLoad()
    End Sub

    ''' <summary>
    ''' Only a missing row resets state; a found row overwrites fields through LoadDataRow, and
    ''' any field that row holds as NULL keeps its default.
    ''' </summary>
    Private Sub OnLoad()
        'Retrieve the record
        Dim dr As DataRow = (New ReportViewFieldAssignments(_connectionString, _currentuserID)).GetReportViewFieldAssignment(_ID)

        'If found, load the properties
        If dr IsNot Nothing Then
            LoadDataRow(dr)
        Else
            'Clear properties
            _ID = 0
        End If
    End Sub

    ''' <summary>
    ''' Copies one DataRow into the fields, and every column named below must exist, since the
    ''' DataRow indexer throws for an unknown column name. Numeric columns pass through
    ''' IsNumeric first, so NULL leaves the field at its current value (0 on a fresh object)
    ''' instead of failing CInt. Date and boolean columns are skipped only when DBNull. Text
    ''' columns go through ToString and then Trim, so NULL becomes an empty string and " Sum "
    ''' becomes "Sum".
    ''' </summary>
    Public Sub LoadDataRow(ByVal dr As DataRow)

        Dim canLoad As Boolean = False

        ' A row whose id is NULL leaves _ID unchanged, so an object built by the
        ' connection-only constructor keeps ID 0.
        canLoad = IsNumeric(dr("id"))
        If canLoad Then
            _ID = CInt(dr("id"))
        End If
        _guID = Trim(dr("guID").ToString)
        _name = Trim(dr("name").ToString)
        _description = Trim(dr("description").ToString)

        canLoad = IsNumeric(dr("createdByID"))
        If canLoad Then
            _createdByID = CInt(dr("createdByID"))
        End If
        canLoad = IsNumeric(dr("lastModifiedByID"))
        If canLoad Then
            _lastModifiedByID = CInt(dr("lastModifiedByID"))
        End If

        canLoad = Not IsDBNull(dr("createdDate"))
        If canLoad Then
            _createdDate = CDate(dr("createdDate"))
        End If
        canLoad = Not IsDBNull(dr("lastModifiedDate"))
        If canLoad Then
            _lastModifiedDate = CDate(dr("lastModifiedDate"))
        End If

        canLoad = Not IsDBNull(dr("isActive"))
        If canLoad Then
            _isActive = CBool(dr("isActive"))
        End If
        canLoad = Not IsDBNull(dr("isDeleted"))
        If canLoad Then
            _isDeleted = CBool(dr("isDeleted"))
        End If

        canLoad = IsNumeric(dr("reportViewID"))
        If canLoad Then
            _reportViewID = CInt(dr("reportViewID"))
        End If
        canLoad = IsNumeric(dr("fieldID"))
        If canLoad Then
            _fieldID = CInt(dr("fieldID"))
        End If
        canLoad = IsNumeric(dr("aggregateFunctionID"))
        If canLoad Then
            _aggregateFunctionID = CInt(dr("aggregateFunctionID"))
        End If

        ' Read as text and trimmed, so a NULL alias loads as an empty string.
        _alias = Trim(dr("alias").ToString)

        ' A NULL order leaves _order at its previous value, which is 0 on a fresh object; this
        ' matches how the list class writes NULL for any order not above 0.
        canLoad = IsNumeric(dr("order"))
        If canLoad Then
            _order = CInt(dr("order"))
        End If

        canLoad = Not IsDBNull(dr("showInnerChart"))
        If canLoad Then
            _showInnerChart = CBool(dr("showInnerChart"))
        End If

        _createdBy__Name = Trim(dr("createdBy__Name").ToString)
        _lastModifiedBy__Name = Trim(dr("lastModifiedBy__Name").ToString)

    End Sub

#End Region

End Class
