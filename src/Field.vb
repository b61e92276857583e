Imports System.Data
Imports System.Data.SqlClient
Imports System.Collections.Generic

''' <summary>
''' Holds one field definition as private values, filled either by the ID constructor or by a caller
''' passing a row to LoadDataRow; the properties whose names contain a double underscore take their
''' values from columns of that same row with the same names, such as fieldType__Name or
''' parent__Object__Label.
''' </summary>
Public Class Field
    Inherits Libraries.BaseBal

#Region "Properties"

    Private _connection As New SqlConnection
    ''' <summary>
    ''' The connection string and current user ID are handed on to the Fields and Translations
    ''' instances that this class creates for its lookups.
    ''' </summary>
    Private _connectionString As String = ""
    Private _currentuserID As Integer = 0


    ''' <summary>
    ''' Stays 0 until a row is loaded, and is set back to 0 by OnLoad when no row is found, so
    ''' callers can test ID = 0 to tell that nothing was loaded.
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
    Public ReadOnly Property CreatedByID As Integer
        Get
            Return _createdByID
        End Get
    End Property

    Private _lastModifiedByID As Integer = 0
    Public ReadOnly Property LastModifiedByID As Integer
        Get
            Return _lastModifiedByID
        End Get
    End Property

    ''' <summary>
    ''' Set to the UTC time when the instance is created, and kept when the createdDate column is
    ''' null, so it then holds the construction time rather than a stored date.
    ''' </summary>
    Private _createdDate As DateTime = Date.UtcNow
    Public ReadOnly Property CreatedDate As DateTime
        Get
            Return _createdDate
        End Get
    End Property

    Private _lastModifiedDate As DateTime = Date.UtcNow
    Public ReadOnly Property LastModifiedDate As DateTime
        Get
            Return _lastModifiedDate
        End Get
    End Property

    Private _isActive As Boolean = False
    Public Property IsActive() As Boolean
        Get
            Return _isActive
        End Get
        Set(value As Boolean)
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
        Set(value As String)
            _label = value
        End Set
    End Property

    Private _order As Integer = 0
    Public Property Order() As Integer
        Get
            Return _order
        End Get
        Set(value As Integer)
            _order = value
        End Set
    End Property

    Private _objectID As Integer = 0
    Public Property ObjectID() As Integer
        Get
            Return _objectID
        End Get
        Set(value As Integer)
            _objectID = value
        End Set
    End Property

    ''' <summary>
    ''' Defaults to Text, which is kept when the fieldTypeID column is null or not numeric.
    ''' </summary>
    Private _fieldTypeID As Enums.FieldTypes = Enums.FieldTypes.Text
    Public Property FieldTypeID() As Enums.FieldTypes
        Get
            Return _fieldTypeID
        End Get
        Set(value As Enums.FieldTypes)
            _fieldTypeID = value
        End Set
    End Property

    Private _fieldSize As Integer = 0
    Public Property FieldSize() As Integer
        Get
            Return _fieldSize
        End Get
        Set(value As Integer)
            _fieldSize = value
        End Set
    End Property

    Private _parentID As Integer = 0
    Public Property ParentID() As Integer
        Get
            Return _parentID
        End Get
        Set(value As Integer)
            _parentID = value
        End Set
    End Property

    Private _defaultValue As String = ""
    Public Property DefaultValue() As String
        Get
            Return _defaultValue
        End Get
        Set(value As String)
            _defaultValue = value
        End Set
    End Property

    Private _helpInfo As String = ""
    Public Property HelpInfo() As String
        Get
            Return _helpInfo
        End Get
        Set(value As String)
            _helpInfo = value
        End Set
    End Property

    Private _isRequired As Boolean = False
    Public Property IsRequired() As Boolean
        Get
            Return _isRequired
        End Get
        Set(value As Boolean)
            _isRequired = value
        End Set
    End Property

    Private _isEditable As Boolean = False
    Public Property IsEditable() As Boolean
        Get
            Return _isEditable
        End Get
        Set(value As Boolean)
            _isEditable = value
        End Set
    End Property

    Private _isSelectable As Boolean = False
    Public Property IsSelectable() As Boolean
        Get
            Return _isSelectable
        End Get
        Set(value As Boolean)
            _isSelectable = value
        End Set
    End Property

    Private _isFilterable As Boolean = False
    Public Property IsFilterable() As Boolean
        Get
            Return _isFilterable
        End Get
        Set(value As Boolean)
            _isFilterable = value
        End Set
    End Property

    Private _isAggregateable As Boolean = False
    Public Property IsAggregateable() As Boolean
        Get
            Return _isAggregateable
        End Get
        Set(value As Boolean)
            _isAggregateable = value
        End Set
    End Property

    Private _isUniqueEnforced As Boolean = False
    Public Property IsUniqueEnforced() As Boolean
        Get
            Return _isUniqueEnforced
        End Get
        Set(value As Boolean)
            _isUniqueEnforced = value
        End Set
    End Property

    Private _isExternalID As Boolean = False
    Public Property IsExternalID() As Boolean
        Get
            Return _isExternalID
        End Get
        Set(value As Boolean)
            _isExternalID = value
        End Set
    End Property

    Private _fieldType__Name As String = ""
    Public ReadOnly Property FieldType__Name As String
        Get
            Return _fieldType__Name
        End Get
    End Property

    Private _fieldType__Label As String = ""
    Public ReadOnly Property FieldType__Label As String
        Get
            Return _fieldType__Label
        End Get
    End Property

    Private _object__Name As String = ""
    Public ReadOnly Property Object__Name As String
        Get
            Return _object__Name
        End Get
    End Property

    Private _object__Label As String = ""
    Public ReadOnly Property Object__Label As String
        Get
            Return _object__Label
        End Get
    End Property

    Private _object__PluralLabel As String = ""
    Public ReadOnly Property Object__PluralLabel As String
        Get
            Return _object__PluralLabel
        End Get
    End Property

    Private _object__IsPublic As Boolean = False
    Public ReadOnly Property Object__IsPublic As Boolean
        Get
            Return _object__IsPublic
        End Get
    End Property

    Private _object__IsTranslatable As Boolean = False
    Public ReadOnly Property Object__IsTranslatable As Boolean
        Get
            Return _object__IsTranslatable
        End Get
    End Property

    Private _parent__GuID As String = ""
    Public ReadOnly Property Parent__GuID As String
        Get
            Return _parent__GuID
        End Get
    End Property

    Private _parent__Name As String = ""
    Public ReadOnly Property Parent__Name As String
        Get
            Return _parent__Name
        End Get
    End Property

    Private _parent__Label As String = ""
    Public ReadOnly Property Parent__Label As String
        Get
            Return _parent__Label
        End Get
    End Property

    Private _parent__ObjectID As Integer = 0
    Public ReadOnly Property Parent__ObjectID As String
        Get
            Return _parent__ObjectID
        End Get
    End Property

    Private _parent__Object__GuID As String = ""
    Public ReadOnly Property Parent__Object__GuID As String
        Get
            Return _parent__Object__GuID
        End Get
    End Property

    Private _parent__Object__Name As String = ""
    Public ReadOnly Property Parent__Object__Name As String
        Get
            Return _parent__Object__Name
        End Get
    End Property

    Private _parent__Object__Label As String = ""
    Public ReadOnly Property Parent__Object__Label As String
        Get
            Return _parent__Object__Label
        End Get
    End Property

    Private _parent__Object__PluralLabel As String = ""
    Public ReadOnly Property Parent__Object__PluralLabel As String
        Get
            Return _parent__Object__PluralLabel
        End Get
    End Property

    Private _parent__Object__IsPublic As Boolean = False
    Public ReadOnly Property Parent__Object__IsPublic As Boolean
        Get
            Return _parent__Object__IsPublic
        End Get
    End Property

    Private _parent__Object__IsTranslatable As Boolean = False
    Public ReadOnly Property Parent__Object__IsTranslatable As Boolean
        Get
            Return _parent__Object__IsTranslatable
        End Get
    End Property

    Private _owner__Name As String = ""
    Public ReadOnly Property Owner__Name As String
        Get
            Return _owner__Name
        End Get
    End Property

    Private _createdBy__Name As String = ""
    Public ReadOnly Property CreatedBy__Name As String
        Get
            Return _createdBy__Name
        End Get
    End Property

    Private _lastModifiedBy__Name As String = ""
    Public ReadOnly Property LastModifiedBy__Name As String
        Get
            Return _lastModifiedBy__Name
        End Get
    End Property


#End Region


#Region "Methods"

    ''' <summary>
    ''' Builds an empty instance without reading anything; callers then fill it through LoadDataRow
    ''' or the writable properties, and the read-only properties keep their defaults unless
    ''' LoadDataRow sets them.
    ''' </summary>
    Public Sub New(ByVal connectionString As String, ByVal currentuserID As Integer)
        MyBase.New()

        Me._connection = New SqlConnection(connectionString)
        Me._connectionString = connectionString
        Me._currentuserID = currentuserID
    End Sub
    Public Sub New(ByVal ID As Integer, ByVal connectionString As String, ByVal currentuserID As Integer)
        MyBase.New()

        ' The connection string and user ID must be stored before OnLoad runs, because OnLoad
        ' builds its Fields instance from them.
        Me._connection = New SqlConnection(connectionString)
        Me._connectionString = connectionString
        Me._currentuserID = currentuserID

        Me._ID = ID
        Me.OnLoad()
    End Sub
    ''' <summary>
    ''' Asks Fields.GetField for the row matching _ID; when it returns Nothing, every value except
    ''' the ID keeps its default.
    ''' </summary>
    Private Sub OnLoad()
        Dim otherFields As Bals.Fields = New Bals.Fields(Me._connectionString, Me._currentuserID)

        Dim dr As DataRow = otherFields.GetField(Me._ID)
        If Not (dr Is Nothing) Then
            Me.LoadDataRow(dr)
        Else
            Me._ID = 0
        End If
    End Sub
    ''' <summary>
    ''' Copies each column into its backing value; every column named here must exist in the row's
    ''' table, or the DataRow indexer throws an ArgumentException, so the row must come from a query
    ''' that returns all of them.
    ''' </summary>
    Public Sub LoadDataRow(ByVal dr As DataRow)

        ' Numeric columns are assigned only when IsNumeric is true, so a null keeps the previous
        ' value: on a fresh instance a null ownerID leaves _ownerID at 0, and on an already loaded
        ' instance the old value stays.
        If IsNumeric(dr("id")) Then Me._ID = dr("id")
        ' Text columns go through ToString and Trim; DBNull.ToString returns an empty string, so a
        ' null guID becomes "" and " abc " becomes "abc".
        Me._guID = Trim(dr("guID").ToString)
        Me._name = Trim(dr("name").ToString)
        Me._description = Trim(dr("description").ToString)
        If IsNumeric(dr("ownerID")) Then Me._ownerID = dr("ownerID")
        If IsNumeric(dr("createdByID")) Then Me._createdByID = dr("createdByID")
        If IsNumeric(dr("lastModifiedByID")) Then Me._lastModifiedByID = dr("lastModifiedByID")
        ' Dates and flags are guarded only against DBNull; any other value is converted
        ' implicitly, so a value of the wrong type raises an InvalidCastException partway through,
        ' leaving earlier columns already copied.
        If Not IsDBNull(dr("createdDate")) Then Me._createdDate = dr("createdDate")
        If Not IsDBNull(dr("lastModifiedDate")) Then Me._lastModifiedDate = dr("lastModifiedDate")
        If Not IsDBNull(dr("isActive")) Then Me._isActive = dr("isActive")
        If Not IsDBNull(dr("isDeleted")) Then Me._isDeleted = dr("isDeleted")
        Me._label = Trim(dr("label").ToString)
        If IsNumeric(dr("order")) Then Me._order = dr("order")
        If IsNumeric(dr("objectID")) Then Me._objectID = dr("objectID")
        ' The number is converted to Enums.FieldTypes; a number that is not defined in the enum is
        ' still stored as that numeric value.
        If IsNumeric(dr("fieldTypeID")) Then Me._fieldTypeID = dr("fieldTypeID")
        If IsNumeric(dr("fieldSize")) Then Me._fieldSize = dr("fieldSize")
        If IsNumeric(dr("parentID")) Then Me._parentID = dr("parentID")
        Me._defaultValue = Trim(dr("defaultValue").ToString)
        Me._helpInfo = Trim(dr("helpInfo").ToString)
        If Not IsDBNull(dr("isRequired")) Then Me._isRequired = dr("isRequired")
        If Not IsDBNull(dr("isEditable")) Then Me._isEditable = dr("isEditable")
        If Not IsDBNull(dr("isSelectable")) Then Me._isSelectable = dr("isSelectable")
        If Not IsDBNull(dr("isFilterable")) Then Me._isFilterable = dr("isFilterable")
        If Not IsDBNull(dr("isAggregateable")) Then Me._isAggregateable = dr("isAggregateable")
        If Not IsDBNull(dr("isUniqueEnforced")) Then Me._isUniqueEnforced = dr("isUniqueEnforced")
        If Not IsDBNull(dr("isExternalID")) Then Me._isExternalID = dr("isExternalID")
        Me._fieldType__Name = Trim(dr("fieldType__Name").ToString)
        Me._fieldType__Label = Trim(dr("fieldType__Label").ToString)
        Me._object__Name = Trim(dr("object__Name").ToString)
        Me._object__Label = Trim(dr("object__Label").ToString)
        Me._object__PluralLabel = Trim(dr("object__PluralLabel").ToString)
        If Not IsDBNull(dr("object__IsPublic")) Then Me._object__IsPublic = dr("object__IsPublic")
        If Not IsDBNull(dr("object__IsTranslatable")) Then Me._object__IsTranslatable = dr("object__IsTranslatable")
        Me._parent__GuID = Trim(dr("parent__GuID").ToString)
        Me._parent__Name = Trim(dr("parent__Name").ToString)
        Me._parent__Label = Trim(dr("parent__Label").ToString)
        If IsNumeric(dr("parent__ObjectID")) Then Me._parent__ObjectID = dr("parent__ObjectID")
        Me._parent__Object__GuID = Trim(dr("parent__Object__GuID").ToString)
        Me._parent__Object__Name = Trim(dr("parent__Object__Name").ToString)
        Me._parent__Object__Label = Trim(dr("parent__Object__Label").ToString)
        Me._parent__Object__PluralLabel = Trim(dr("parent__Object__PluralLabel").ToString)
        If Not IsDBNull(dr("parent__Object__IsPublic")) Then Me._parent__Object__IsPublic = dr("parent__Object__IsPublic")
        If Not IsDBNull(dr("parent__Object__IsTranslatable")) Then Me._parent__Object__IsTranslatable = dr("parent__Object__IsTranslatable")
        Me._owner__Name = Trim(dr("owner__Name").ToString)
        Me._createdBy__Name = Trim(dr("createdBy__Name").ToString)
        Me._lastModifiedBy__Name = Trim(dr("lastModifiedBy__Name").ToString)

    End Sub

    ''' <summary>
    ''' Stores the result of GetTranslatedLabel so that later calls for the same language return it
    ''' without another lookup.
    ''' </summary>
    Private _translatedLabel As String = ""
    Private _translatedLabelLanguageID As Integer = 0
    ''' <summary>
    ''' Starts from the untranslated label, asks Translations for a dictionary keyed by record ID
    ''' for the object name "Field" and this one ID, and replaces the label with the matching
    ''' entry's Label when there is one.
    ''' </summary>
    Public Function GetTranslatedLabel(translateToLanguageID As Integer) As String

        ' The lookup runs only while the stored value is empty or blank, or was stored for another
        ' language: if _label is "Name" and there is no translation, "Name" is stored and returned
        ' for that language from then on; if _label is also empty and no translation exists, the
        ' stored value stays empty and every call queries again.
        If Len(Trim(_translatedLabel)) = 0 OrElse _translatedLabelLanguageID <> translateToLanguageID Then
            _translatedLabel = _label
            _translatedLabelLanguageID = translateToLanguageID

            Dim objIds As List(Of Integer) = New List(Of Integer)
            ' The dictionary method takes a list of IDs, so the list holds just this field's ID.
            objIds.Add(Me._ID)
            Dim translationsBal As Translations = New Translations(Me._connectionString, Me._currentuserID)
            Dim translations As Dictionary(Of Integer, Translations.TranslationLabel) = translationsBal.GetTranslationDictionaryByObjectName(translateToLanguageID, "Field", objIds)
            ' The key is checked first because indexing a Dictionary with a missing key throws
            ' KeyNotFoundException; without a match the untranslated label is kept.
            If translations.ContainsKey(Me._ID) Then
                _translatedLabel = translations(Me._ID).Label
            End If
        End If

        Return _translatedLabel
    End Function

#End Region


End Class
