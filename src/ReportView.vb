Public Class ReportView
    Inherits Libraries.BaseBal

#Region " Variables "

    Private _connection As New SqlClient.SqlConnection
    ''' <summary>
    ''' Passed, together with _currentuserID, to every helper object this class creates in OnLoad
    ''' and GetTranslatedLabel.
    ''' </summary>
    Private _connectionString As String = ""
    ''' <summary>
    ''' The user on whose behalf records are read; it is handed on unchanged to each helper object.
    ''' </summary>
    Private _currentuserID As Integer = 0

    ''' <summary>
    ''' Stays 0 for a new object, and OnLoad resets it to 0 when no row comes back, so 0 marks an
    ''' object with no stored record.
    ''' </summary>
    Private _ID As Integer = 0

    Private _guID As String = ""
    Private _name As String = ""
    Private _description As String = ""
    Private _ownerID As Integer = 0
    Private _createdByID As Integer = 0
    Private _lastModifiedByID As Integer = 0
    ''' <summary>
    ''' Both dates start at the UTC time the object was built. A loaded record keeps that value when
    ''' its date column is null, so the date then shows when this object was created, not when the
    ''' record was.
    ''' </summary>
    Private _createdDate As DateTime = DateTime.UtcNow
    Private _lastModifiedDate As DateTime = DateTime.UtcNow
    Private _isActive As Boolean = False
    Private _isDeleted As Boolean = False

    Private _label As String = ""
    Private _category As String = ""
    Private _objectID As Integer = 0
    ''' <summary>
    ''' Detail is kept when the row has no numeric reportTypeID.
    ''' </summary>
    Private _reportTypeID As ReportTypes.Types = ReportTypes.Types.Detail
    Private _criteriaID As Integer = 0
    Private _isPublic As Boolean = False
    Private _orderByFieldID As Integer = 0
    Private _orderByArrangement As String = ""
    Private _orderByField2ID As Integer = 0
    Private _orderByArrangement2 As String = ""
    Private _aggregateNestFieldID As Integer = 0

    ''' <summary>
    ''' The double-underscore fields hold extra columns of the same row, named after related items.
    ''' Only OnLoad fills them, and they are exposed read-only.
    ''' </summary>
    Private _object__GuID As String = ""
    Private _object__Name As String = ""
    Private _object__Label As String = ""
    Private _object__PluralLabel As String = ""
    Private _reportType__Name As String = ""
    Private _criteria__Name As String = ""
    Private _criteria__Condition As String = ""
    Private _orderByField__Name As String = ""
    Private _orderByField__Label As String = ""
    Private _orderByField2__Name As String = ""
    Private _orderByField2__Label As String = ""
    Private _aggregateNestField__Name As String = ""
    Private _aggregateNestField__Label As String = ""
    ''' <summary>
    ''' Text is kept when the aggregate field's type column is null or not numeric.
    ''' </summary>
    Private _aggregateNestField__FieldTypeID As Enums.FieldTypes = Enums.FieldTypes.Text
    Private _owner__Name As String = ""
    Private _createdBy__Name As String = ""
    Private _lastModifiedBy__Name As String = ""

    ''' <summary>
    ''' Empty until GetTranslatedLabel first fills it with non-blank text; after that, that method
    ''' returns it without querying again.
    ''' </summary>
    Private _translatedLabel As String = ""
    Private _translatedLanguageID As Integer = 0
#End Region

#Region "Properties"
    ''' <summary>
    ''' Read-only: only the ID constructor sets it, and OnLoad clears it to 0 when the lookup
    ''' misses.
    ''' </summary>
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

    ''' <summary>
    ''' This setter and the ones below change only the in-memory copy; the loaded audit and lookup
    ''' values are left as they were.
    ''' </summary>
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
    ''' GetTranslatedLabel reads this value only until it has stored a non-blank result, so a later
    ''' change here does not alter a translation already kept.
    ''' </summary>
    Public Property Label() As String
        Get
            Return _label
        End Get
        Set(ByVal value As String)
            _label = value
        End Set
    End Property

    Public Property Category() As String
        Get
            Return _category
        End Get
        Set(ByVal value As String)
            _category = value
        End Set
    End Property

    Public Property ObjectID() As Integer
        Get
            Return _objectID
        End Get
        Set(ByVal value As Integer)
            _objectID = value
        End Set
    End Property

    ''' <summary>
    ''' The setter accepts any value of the enum type; OnLoad casts the stored number straight to
    ''' it.
    ''' </summary>
    Public Property ReportTypeID() As ReportTypes.Types
        Get
            Return _reportTypeID
        End Get
        Set(ByVal value As ReportTypes.Types)
            _reportTypeID = value
        End Set
    End Property

    Public Property CriteriaID() As Integer
        Get
            Return _criteriaID
        End Get
        Set(ByVal value As Integer)
            _criteriaID = value
        End Set
    End Property

    Public Property IsPublic() As Boolean
        Get
            Return _isPublic
        End Get
        Set(ByVal value As Boolean)
            _isPublic = value
        End Set
    End Property

    ''' <summary>
    ''' First sort field, paired with OrderByArrangement, which is loaded as trimmed text; the
    ''' second field and OrderByArrangement2 follow the same pattern.
    ''' </summary>
    Public Property OrderByFieldID() As Integer
        Get
            Return _orderByFieldID
        End Get
        Set(ByVal value As Integer)
            _orderByFieldID = value
        End Set
    End Property

    Public Property OrderByArrangement() As String
        Get
            Return _orderByArrangement
        End Get
        Set(ByVal value As String)
            _orderByArrangement = value
        End Set
    End Property

    Public Property OrderByField2ID() As Integer
        Get
            Return _orderByField2ID
        End Get
        Set(ByVal value As Integer)
            _orderByField2ID = value
        End Set
    End Property

    Public Property OrderByArrangement2() As String
        Get
            Return _orderByArrangement2
        End Get
        Set(ByVal value As String)
            _orderByArrangement2 = value
        End Set
    End Property

    Public Property AggregateNestFieldID() As Integer
        Get
            Return _aggregateNestFieldID
        End Get
        Set(ByVal value As Integer)
            _aggregateNestFieldID = value
        End Set
    End Property

    Public ReadOnly Property Object__GuID() As String
        Get
            Return _object__GuID
        End Get
    End Property

    Public ReadOnly Property Object__Name() As String
        Get
            Return _object__Name
        End Get
    End Property

    Public ReadOnly Property Object__Label() As String
        Get
            Return _object__Label
        End Get
    End Property

    Public ReadOnly Property Object__PluralLabel() As String
        Get
            Return _object__PluralLabel
        End Get
    End Property

    Public ReadOnly Property ReportType__Name() As String
        Get
            Return _reportType__Name
        End Get
    End Property

    Public ReadOnly Property Criteria__Name() As String
        Get
            Return _criteria__Name
        End Get
    End Property

    Public ReadOnly Property Criteria__Condition() As String
        Get
            Return _criteria__Condition
        End Get
    End Property

    Public ReadOnly Property OrderByField__Name() As String
        Get
            Return _orderByField__Name
        End Get
    End Property

    Public ReadOnly Property OrderByField__Label() As String
        Get
            Return _orderByField__Label
        End Get
    End Property

    Public ReadOnly Property OrderByField2__Name() As String
        Get
            Return _orderByField2__Name
        End Get
    End Property

    Public ReadOnly Property OrderByField2__Label() As String
        Get
            Return _orderByField2__Label
        End Get
    End Property

    Public ReadOnly Property AggregateNestField__Name() As String
        Get
            Return _aggregateNestField__Name
        End Get
    End Property

    Public ReadOnly Property AggregateNestField__Label() As String
        Get
            Return _aggregateNestField__Label
        End Get
    End Property

    Public ReadOnly Property AggregateNestField__FieldTypeID() As Enums.FieldTypes
        Get
            Return _aggregateNestField__FieldTypeID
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
    ''' Builds an empty object: nothing is read, ID stays 0 and every field keeps its default, with
    ''' both dates set to the construction time.
    ''' </summary>
    Public Sub New(ByVal connectionString As String, ByVal currentuserID As Integer)
        'this is for when creating a new record
        _connection = New SqlClient.SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID
    End Sub

    ''' <summary>
    ''' Loads the record at once; check ID afterwards, since OnLoad sets it back to 0 when no row
    ''' comes back.
    ''' </summary>
    Public Sub New(ByVal ID As Integer, ByVal connectionString As String, ByVal currentuserID As Integer)
        'this is for when pulling an existing record
        _connection = New SqlClient.SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID

        ' _ID must be set before OnLoad, which looks the row up by it.
        _ID = ID
        Call OnLoad()
    End Sub

    ''' <summary>
    ''' Copies one row from ReportViews.GetReportView into the fields. Text columns go through
    ''' ToString and Trim, so a null column becomes an empty string. Numeric columns are copied only
    ''' when IsNumeric passes, so a null keeps 0 or the enum default. Dates and flags are copied
    ''' only when not DBNull. A column missing from the row makes Item throw, so the row must carry
    ''' every name read here.
    ''' </summary>
    Private Sub OnLoad()

        Dim records As New ReportViews(_connectionString, _currentuserID)
        Dim myRow As DataRow = records.GetReportView(_ID)

        If Not (myRow Is Nothing) Then

            _guID = Trim(myRow.Item("guID").ToString)
            _name = Trim(myRow.Item("name").ToString)
            _description = Trim(myRow.Item("description").ToString)

            ' Example: a null ownerID leaves _ownerID at 0, while an ownerID of 17 sets it to 17.
            If IsNumeric(myRow.Item("ownerID")) Then _ownerID = CInt(myRow.Item("ownerID"))
            If IsNumeric(myRow.Item("createdByID")) Then _createdByID = CInt(myRow.Item("createdByID"))
            If IsNumeric(myRow.Item("lastModifiedByID")) Then _lastModifiedByID = CInt(myRow.Item("lastModifiedByID"))
            If Not IsDBNull(myRow.Item("createdDate")) Then _createdDate = CDate(myRow.Item("createdDate"))
            If Not IsDBNull(myRow.Item("lastModifiedDate")) Then _lastModifiedDate = CDate(myRow.Item("lastModifiedDate"))
            ' Null flags stay False; IsDeleted has no setter, so only this load changes it.
            If Not IsDBNull(myRow.Item("isActive")) Then _isActive = CBool(myRow.Item("isActive"))
            If Not IsDBNull(myRow.Item("isDeleted")) Then _isDeleted = CBool(myRow.Item("isDeleted"))

            _label = Trim(myRow.Item("label").ToString)
            _category = Trim(myRow.Item("category").ToString)
            If IsNumeric(myRow.Item("objectID")) Then _objectID = CInt(myRow.Item("objectID"))
            If IsNumeric(myRow.Item("reportTypeID")) Then _reportTypeID = CType(myRow.Item("reportTypeID"), ReportTypes.Types)
            If IsNumeric(myRow.Item("criteriaID")) Then _criteriaID = CInt(myRow.Item("criteriaID"))
            If Not IsDBNull(myRow.Item("isPublic")) Then _isPublic = CBool(myRow.Item("isPublic"))
            If IsNumeric(myRow.Item("orderByFieldID")) Then _orderByFieldID = CInt(myRow.Item("orderByFieldID"))
            _orderByArrangement = Trim(myRow.Item("orderByArrangement").ToString)
            If IsNumeric(myRow.Item("orderByField2ID")) Then _orderByField2ID = CInt(myRow.Item("orderByField2ID"))
            _orderByArrangement2 = Trim(myRow.Item("orderByArrangement2").ToString)
            ' Null or non-numeric link IDs, such as criteriaID or orderByField2ID, stay 0.
            If IsNumeric(myRow.Item("aggregateNestFieldID")) Then _aggregateNestFieldID = CInt(myRow.Item("aggregateNestFieldID"))

            ' Lookup text for related items; any null column arrives as an empty string.
            _object__GuID = Trim(myRow.Item("object__GuID").ToString)
            _object__Name = Trim(myRow.Item("object__Name").ToString)
            _object__Label = Trim(myRow.Item("object__Label").ToString)
            _object__PluralLabel = Trim(myRow.Item("object__PluralLabel").ToString)
            _reportType__Name = Trim(myRow.Item("reportType__Name").ToString)
            _criteria__Name = Trim(myRow.Item("criteria__Name").ToString)
            _criteria__Condition = Trim(myRow.Item("criteria__Condition").ToString)
            _orderByField__Name = Trim(myRow.Item("orderByField__Name").ToString)
            _orderByField__Label = Trim(myRow.Item("orderByField__Label").ToString)
            _orderByField2__Name = Trim(myRow.Item("orderByField2__Name").ToString)
            _orderByField2__Label = Trim(myRow.Item("orderByField2__Label").ToString)
            _aggregateNestField__Name = Trim(myRow.Item("aggregateNestField__Name").ToString)
            _aggregateNestField__Label = Trim(myRow.Item("aggregateNestField__Label").ToString)
            ' The field type enum follows the same pattern: a null or non-numeric value keeps
            ' Text.
            If IsNumeric(myRow.Item("aggregateNestField__FieldTypeID")) Then _aggregateNestField__FieldTypeID = CType(myRow.Item("aggregateNestField__FieldTypeID"), Enums.FieldTypes)
            _owner__Name = Trim(myRow.Item("owner__Name").ToString)
            _createdBy__Name = Trim(myRow.Item("createdBy__Name").ToString)
            _lastModifiedBy__Name = Trim(myRow.Item("lastModifiedBy__Name").ToString)
        Else
            ' No row: only _ID is reset, and every other field keeps the default it had at
            ' construction.
            _ID = 0
        End If

    End Sub

    ''' <summary>
    ''' Returns the label in the requested language, falling back to Label when no translation
    ''' exists for this ID. The result is stored in _translatedLabel. Once that holds non-blank
    ''' text, every later call for the same language ID returns it without a query.
    ''' </summary>
    Public Function GetTranslatedLabel(ByVal translateToLanguageID As Integer) As String
        ' This checks for blank text, not Nothing: a result that is still empty or whitespace,
        ' such as an empty Label with no translation, makes the next call query again.
        If Len(Trim(_translatedLabel)) = 0 OrElse _translatedLanguageID <> translateToLanguageID Then
            _translatedLanguageID = translateToLanguageID
            'do the initial assignment
            _translatedLabel = _label

            ' The lookup takes a list of IDs; this object asks for its own ID only.
            Dim myIDs As New List(Of Integer)
            myIDs.Add(_ID)
            'pull the translated label
            Dim translations As New Translations(_connectionString, _currentuserID)
            ' 'ReportView' is passed as the object name along with the one-item ID list, and the
            ' result is keyed by record ID.
            Dim translationDictionary As Dictionary(Of Integer, Translations.TranslationLabel) = translations.GetTranslationDictionaryByObjectName(translateToLanguageID, "ReportView", myIDs)
            ' Example: with Label 'Sales', language 2 and the dictionary {5: 'Ventes'} for ID 5,
            ' the result is 'Ventes'. With no key 5 it stays 'Sales', and a later call for
            ' language 3 looks the label up again.
            If translationDictionary.ContainsKey(_ID) Then _translatedLabel = translationDictionary.Item(_ID).Label

        End If

        Return _translatedLabel

    End Function

End Class
