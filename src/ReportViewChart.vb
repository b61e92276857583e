Public Class ReportViewChart
    Inherits Libraries.BaseBal

#Region " Variables "

    Private _connection As New SqlClient.SqlConnection
    Private _connectionString As String = ""
    Private _currentuserID As Integer = 0

    ''' <summary>
    ''' 0 for a new object, and OnLoad resets it to 0 when the chart row is not found.
    ''' </summary>
    Private _ID As Integer = 0

    Private _guID As String = ""
    Private _name As String = ""
    Private _description As String = ""
    Private _ownerID As Integer = 0
    Private _createdByID As Integer = 0
    Private _lastModifiedByID As Integer = 0
    ''' <summary>
    ''' Construction time in UTC; kept when the loaded row has a null date.
    ''' </summary>
    Private _createdDate As DateTime = DateTime.UtcNow
    Private _lastModifiedDate As DateTime = DateTime.UtcNow
    Private _isActive As Boolean = False
    Private _isDeleted As Boolean = False

    Private _label As String = ""
    ''' <summary>
    ''' Numeric link to a report view; its trimmed guID, name and label arrive in the reportView__
    ''' fields.
    ''' </summary>
    Private _reportViewID As Integer = 0
    ''' <summary>
    ''' Stays 0 when the row's chartTypeID is null or not numeric; chartType__Name and
    ''' chartType__SettingName come with the same row.
    ''' </summary>
    Private _chartTypeID As Integer = 0
    ''' <summary>
    ''' Filled from the column named order; stays 0 when that column is null.
    ''' </summary>
    Private _order As Integer = 0

    ''' <summary>
    ''' The double-underscore fields carry extra columns of the same row; only OnLoad fills them,
    ''' and they have no setters.
    ''' </summary>
    Private _reportview__GuID As String = ""
    Private _reportView__Name As String = ""
    Private _reportView__Label As String = ""
    Private _chartType__Name As String = ""
    Private _chartType__SettingName As String = ""
    Private _owner__Name As String = ""
    Private _createdBy__Name As String = ""
    Private _lastModifiedBy__Name As String = ""

    ''' <summary>
    ''' Holds the result of the first GetTranslatedLabel call that produced non-blank text.
    ''' </summary>
    Private _translatedLabel As String = ""
    Private _translatedLanguageID As Integer = 0
#End Region

#Region "Properties"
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

    ''' <summary>
    ''' Changing this after GetTranslatedLabel has stored a value does not update that value.
    ''' </summary>
    Public Property Label() As String
        Get
            Return _label
        End Get
        Set(ByVal value As String)
            _label = value
        End Set
    End Property

    Public Property ReportViewID() As Integer
        Get
            Return _reportViewID
        End Get
        Set(ByVal value As Integer)
            _reportViewID = value
        End Set
    End Property

    Public Property ChartTypeID() As Integer
        Get
            Return _chartTypeID
        End Get
        Set(ByVal value As Integer)
            _chartTypeID = value
        End Set
    End Property

    ''' <summary>
    ''' Square brackets escape the name Order, which Visual Basic also uses as a keyword.
    ''' </summary>
    Public Property [Order]() As Integer
        Get
            Return _order
        End Get
        Set(ByVal value As Integer)
            _order = value
        End Set
    End Property

    Public ReadOnly Property ReportView__GuID() As String
        Get
            Return _reportview__GuID
        End Get
    End Property

    Public ReadOnly Property ReportView__Name() As String
        Get
            Return _reportView__Name
        End Get
    End Property

    Public ReadOnly Property ReportView__Label() As String
        Get
            Return _reportView__Label
        End Get
    End Property

    Public ReadOnly Property ChartType__Name() As String
        Get
            Return _chartType__Name
        End Get
    End Property

    Public ReadOnly Property ChartType__SettingName() As String
        Get
            Return _chartType__SettingName
        End Get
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

    ''' <summary>
    ''' Creates an empty chart: no query is made, ID stays 0 and every field keeps its default.
    ''' </summary>
    Public Sub New(ByVal connectionString As String, ByVal currentuserID As Integer)
        'this is for when creating a new record
        _connection = New SqlClient.SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID
    End Sub

    ''' <summary>
    ''' Fetches the chart straight away; afterwards ID is 0 if the lookup found no row.
    ''' </summary>
    Public Sub New(ByVal ID As Integer, ByVal connectionString As String, ByVal currentuserID As Integer)
        'this is for when pulling an existing record
        _connection = New SqlClient.SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID

        _ID = ID
        Call OnLoad()

    End Sub

    ''' <summary>
    ''' Reads one row from ReportViewCharts.GetReportViewChart into the fields. Text columns are
    ''' trimmed, and null ones become empty strings. IDs and order are copied only when IsNumeric
    ''' passes, and dates and flags only when not DBNull. Every column named here must be in the
    ''' row, or Item throws.
    ''' </summary>
    Private Sub OnLoad()

        Dim records As New ReportViewCharts(_connectionString, _currentuserID)
        Dim myRow As DataRow = records.GetReportViewChart(_ID)

        If Not (myRow Is Nothing) Then

            _guID = Trim(myRow.Item("guID").ToString)
            _name = Trim(myRow.Item("name").ToString)
            _description = Trim(myRow.Item("description").ToString)

            If IsNumeric(myRow.Item("ownerID")) Then _ownerID = CInt(myRow.Item("ownerID"))
            If IsNumeric(myRow.Item("createdByID")) Then _createdByID = CInt(myRow.Item("createdByID"))
            If IsNumeric(myRow.Item("lastModifiedByID")) Then _lastModifiedByID = CInt(myRow.Item("lastModifiedByID"))
            If Not IsDBNull(myRow.Item("createdDate")) Then _createdDate = CDate(myRow.Item("createdDate"))
            If Not IsDBNull(myRow.Item("lastModifiedDate")) Then _lastModifiedDate = CDate(myRow.Item("lastModifiedDate"))
            If Not IsDBNull(myRow.Item("isActive")) Then _isActive = CBool(myRow.Item("isActive"))
            If Not IsDBNull(myRow.Item("isDeleted")) Then _isDeleted = CBool(myRow.Item("isDeleted"))

            _label = Trim(myRow.Item("label").ToString)

            If IsNumeric(myRow.Item("reportViewID")) Then _reportViewID = CInt(myRow.Item("reportViewID"))
            If IsNumeric(myRow.Item("chartTypeID")) Then _chartTypeID = CInt(myRow.Item("chartTypeID"))
            ' Example: an order of 3 sets _order to 3, while a null order leaves 0.
            If IsNumeric(myRow.Item("order")) Then _order = CInt(myRow.Item("order"))

            _reportview__GuID = Trim(myRow.Item("reportView__GuID").ToString)
            _reportView__Name = Trim(myRow.Item("reportView__Name").ToString)
            _reportView__Label = Trim(myRow.Item("reportView__Label").ToString)
            _chartType__Name = Trim(myRow.Item("chartType__Name").ToString)
            _chartType__SettingName = Trim(myRow.Item("chartType__SettingName").ToString)

            _owner__Name = Trim(myRow.Item("owner__Name").ToString)
            _createdBy__Name = Trim(myRow.Item("createdBy__Name").ToString)
            _lastModifiedBy__Name = Trim(myRow.Item("lastModifiedBy__Name").ToString)

        Else
            ' On a miss only the ID is cleared; everything else keeps its construction defaults.
            _ID = 0
        End If

    End Sub

    ''' <summary>
    ''' Works like the report view method but passes 'ReportViewChart' as the object name. It
    ''' returns the translation for this chart's ID in the given language, or else Label. The first
    ''' non-blank result is kept and returned on later calls for the same language.
    ''' </summary>
    Public Function GetTranslatedLabel(ByVal translateToLanguageID As Integer) As String
        ' An empty or whitespace stored value counts as not yet loaded, so an empty Label with no
        ' translation causes a fresh query on each call.
        If Len(Trim(_translatedLabel)) = 0 OrElse _translatedLanguageID <> translateToLanguageID Then
            _translatedLanguageID = translateToLanguageID
            'do the initial assignment
            _translatedLabel = _label

            Dim myIDs As New List(Of Integer)
            ' The lookup takes a list; here it holds this chart's ID alone.
            myIDs.Add(_ID)
            'pull the translated label
            Dim translations As New Translations(_connectionString, _currentuserID)
            Dim translationDictionary As Dictionary(Of Integer, Translations.TranslationLabel) = translations.GetTranslationDictionaryByObjectName(translateToLanguageID, "ReportViewChart", myIDs)
            ' Example: chart 12 labelled 'Revenue', with the translation 'Ingresos' under key 12,
            ' returns 'Ingresos'; without key 12 it returns 'Revenue'.
            If translationDictionary.ContainsKey(_ID) Then _translatedLabel = translationDictionary.Item(_ID).Label

        End If

        Return _translatedLabel

    End Function

End Class
