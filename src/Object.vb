Imports System.Data
Imports System.Data.SqlClient
Imports Core.Enums
Imports Core.Libraries
Imports Core.Logics

''' <summary>
''' Holds one record-type definition: its own columns mapped from a single DataRow, plus the list of
''' its fields, each also indexed by lowercased name and by ID for lookups. The two-argument
''' constructor builds it empty, and the three-argument one loads it from the database.
''' </summary>
Public Class [Object]
    Inherits BaseBal

#Region " Variables "

    Private _connection As SqlConnection = New SqlConnection()
    Private _connectionString As String = ""
    Private _currentuserID As Integer = 0

    '//private variables
    Private _ID As Integer = 0
    Private _guID As String = ""
    Private _name As String = ""
    Private _description As String = ""
    Private _ownerID As Integer = 0

    Private _createdByID As Integer = 0
    Private _lastModifiedByID As Integer = 0
    ''' <summary>
    ''' Both dates start as the moment of construction in UTC and keep that value when the loaded
    ''' row holds DBNull in the matching column.
    ''' </summary>
    Private _createdDate As Date = Date.UtcNow
    Private _lastModifiedDate As Date = Date.UtcNow
    Private _isActive As Boolean = False
    Private _isDeleted As Boolean = False

    Private _coreID As Integer = 0
    ''' <summary>
    ''' Stays Standard when the objectTypeID column is not numeric, for example when it is DBNull.
    ''' </summary>
    Private _objectTypeID As ObjectTypes.Types = ObjectTypes.Types.Standard
    Private _label As String = ""
    Private _pluralLabel As String = ""
    Private _isSetup As Boolean = False
    Private _isPublic As Boolean = False
    Private _isTranslatable As Boolean = False
    Private _isProcessSetupable As Boolean = False
    Private _isValidationSetupable As Boolean = False

    Private _owner__Name As String = ""
    Private _createdBy__Name As String = ""
    Private _lastModifiedBy__Name As String = ""

    ''' <summary>
    ''' Fields in the order the query returned them; the same Field instances are also stored in
    ''' _htfields.
    ''' </summary>
    Private _fields As List(Of Field) = New List(Of Field)()
    ''' <summary>
    ''' Each field is stored twice here, once under its lowercased name (a String key) and once
    ''' under its ID (an Integer key); because the keys differ in type, a name "5" and an ID 5 never
    ''' collide.
    ''' </summary>
    Private _htfields As Hashtable = New Hashtable()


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
    Public Property CoreID() As Integer
        Get
            Return _coreID
        End Get
        Set(ByVal value As Integer)
            _coreID = value
        End Set
    End Property
    Public Property ObjectTypeID() As ObjectTypes.Types
        Get
            Return _objectTypeID
        End Get
        Set(ByVal value As ObjectTypes.Types)
            _objectTypeID = value
        End Set
    End Property
    ''' <summary>
    ''' GetTranslatedLabel falls back to this value, but changing it after a successful first call
    ''' does not refresh the cached translation.
    ''' </summary>
    Public Property Label() As String
        Get
            Return _label
        End Get
        Set(ByVal value As String)
            _label = value
        End Set
    End Property
    Public Property PluralLabel() As String
        Get
            Return _pluralLabel
        End Get
        Set(ByVal value As String)
            _pluralLabel = value
        End Set
    End Property
    Public Property IsSetup() As Boolean
        Get
            Return _isSetup
        End Get
        Set(ByVal value As Boolean)
            _isSetup = value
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
    Public Property IsTranslatable() As Boolean
        Get
            Return _isTranslatable
        End Get
        Set(ByVal value As Boolean)
            _isTranslatable = value
        End Set
    End Property
    Public Property IsProcessSetupable() As Boolean
        Get
            Return _isProcessSetupable
        End Get
        Set(ByVal value As Boolean)
            _isProcessSetupable = value
        End Set
    End Property
    Public Property IsValidationSetupable() As Boolean
        Get
            Return _isValidationSetupable
        End Get
        Set(ByVal value As Boolean)
            _isValidationSetupable = value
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

    ''' <summary>
    ''' Returns the live list, so adding or removing items changes Fields but not the name and ID
    ''' index used by HasField and GetField.
    ''' </summary>
    Public ReadOnly Property Fields() As List(Of Field)
        Get
            Return _fields
        End Get
    End Property

#End Region

#Region " New "

    ''' <summary>
    ''' Leaves ID at 0 and loads nothing; values must come from LoadDataRow or the setters.
    ''' </summary>
    Public Sub New(connectionString As String, currentuserID As Integer)
        MyBase.New()

        '//set values
        _connection = New SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID
    End Sub

    ''' <summary>
    ''' Loads the record first, then its fields by _ID. When no row is found, OnLoad sets _ID to 0
    ''' and LoadFields still runs, querying fields whose objectID is 0.
    ''' </summary>
    Public Sub New(ID As Integer, connectionString As String, currentuserID As Integer)
        MyBase.New()

        '//set values
        _connection = New SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID
        _ID = ID
        OnLoad()
        LoadFields()
    End Sub

#End Region

#Region " Methods "

    ''' <summary>
    ''' Reads the row through Objects.GetObject; a missing row sets _ID to 0, which callers can test
    ''' to tell that the load failed.
    ''' </summary>
    Private Sub OnLoad()

        '//create the Objects object
        Dim oobjects As New Objects(_connectionString, _currentuserID)
        Dim dr As DataRow = oobjects.GetObject(_ID)
        If dr IsNot Nothing Then
            LoadDataRow(dr)
        Else
            _ID = 0
        End If

    End Sub

    ''' <summary>
    ''' Private and called only from the loading constructor; a second call would re-add the same
    ''' keys, and Hashtable.Add would throw.
    ''' </summary>
    Private Sub LoadFields()

        '//create where clause for objectID=@objectID
        Dim wheres As List(Of String) = New List(Of String)()
        Dim htWhereParams As Hashtable = New Hashtable()
        ' The ID travels as the @objectID parameter rather than being written into the SQL text;
        ' several conditions would be joined by " And ".
        wheres.Add("objectID=@objectID")
        htWhereParams.Add("@objectID", _ID)

        '//create instance of Fields business layer
        Dim obj As New Fields(_connectionString, _currentuserID)

        '//call GetFields and pass through wheres, whereparams
        '//  returns an DataTable
        Dim dt As DataTable = obj.GetFields("*", String.Join(" And ", wheres.ToArray), htWhereParams, "", 0, 0)

        '//load objectfields
        For Each dr As DataRow In dt.Rows

            Dim oField As New Field(Me._connectionString, Me._currentuserID)
            oField.LoadDataRow(dr)
            ' Hashtable.Add throws ArgumentException on a duplicate key, so two fields whose names
            ' differ only in letter case stop the load partway.
            _htfields.Add(LCase(oField.Name), oField)
            _htfields.Add(oField.ID, oField)
            _fields.Add(oField)

        Next

    End Sub


    ''' <summary>
    ''' Public so that a row fetched elsewhere can fill an instance. Every column named here must
    ''' exist in the row, or the indexer throws. Numeric, date and Boolean columns are assigned only
    ''' when a value is present, so a DBNull keeps the previous value; string columns turn DBNull
    ''' into an empty string through ToString and are trimmed.
    ''' </summary>
    Public Sub LoadDataRow(dr As DataRow)

        ' IsNumeric is False for DBNull, so a null id leaves _ID as it was, for example the ID
        ' passed to the constructor.
        Dim _isNumeric As Boolean = IsNumeric(dr("id"))
        If _isNumeric Then _ID = CInt(dr("id"))

        _guID = Trim(dr("guID").ToString)
        _name = Trim(dr("name").ToString)
        _description = Trim(dr("description").ToString)

        _isNumeric = IsNumeric(dr("ownerID"))
        If _isNumeric Then _ownerID = CInt(dr("ownerID"))

        _isNumeric = IsNumeric(dr("createdByID"))
        If _isNumeric Then _createdByID = CInt(dr("createdByID"))

        _isNumeric = IsNumeric(dr("lastModifiedByID"))
        If _isNumeric Then _lastModifiedByID = CInt(dr("lastModifiedByID"))

        If Not IsDBNull(dr("createdDate")) Then _createdDate = CDate(dr("createdDate"))
        If Not IsDBNull(dr("lastModifiedDate")) Then _lastModifiedDate = CDate(dr("lastModifiedDate"))

        If Not IsDBNull(dr("isActive")) Then _isActive = CBool(dr("isActive"))
        If Not IsDBNull(dr("isDeleted")) Then _isDeleted = CBool(dr("isDeleted"))


        _isNumeric = IsNumeric(dr("coreID"))
        If _isNumeric Then _coreID = CInt(dr("coreID"))

        _isNumeric = IsNumeric(dr("objectTypeID"))
        ' The integer is cast to the enum without a range check, so a number with no named member
        ' is kept as it is.
        If _isNumeric Then _objectTypeID = CType(CInt(dr("objectTypeID")), ObjectTypes.Types)

        _label = Trim(dr("label").ToString)
        _pluralLabel = Trim(dr("pluralLabel").ToString)

        If Not IsDBNull(dr("isSetup")) Then _isSetup = CBool(dr("isSetup"))
        If Not IsDBNull(dr("isPublic")) Then _isPublic = CBool(dr("isPublic"))
        If Not IsDBNull(dr("isTranslatable")) Then _isTranslatable = CBool(dr("isTranslatable"))
        If Not IsDBNull(dr("isProcessSetupable")) Then _isProcessSetupable = CBool(dr("isProcessSetupable"))
        If Not IsDBNull(dr("isValidationSetupable")) Then _isValidationSetupable = CBool(dr("isValidationSetupable"))

        _owner__Name = Trim(dr("owner__Name").ToString)
        _createdBy__Name = Trim(dr("createdBy__Name").ToString)
        _lastModifiedBy__Name = Trim(dr("lastModifiedBy__Name").ToString)

    End Sub


    ''' <summary>
    ''' Caches filled on the first call of the translation methods below.
    ''' </summary>
    Private _translatedLabel As String = ""
    Private _translatedLanguageID As Integer = 0
    Private _translatedPluralLabel As String = ""
    Private _translatedPluralLanguageID As Integer = 0
    Private _dictTranslationRecordIdLabel_Fields As Dictionary(Of Integer, Translations.TranslationLabel)

    ''' <summary>
    ''' Overwrites each Field.Label in place with the translation for the given language; fields
    ''' without a translation keep their label. The work runs only while the dictionary is Nothing,
    ''' so a later call with another language changes nothing.
    ''' </summary>
    Public Sub TranslateFields(translateToLanguageID As Integer)
        If _dictTranslationRecordIdLabel_Fields Is Nothing Then

            '//get the fields for each
            Dim fieldIDs As List(Of Integer) = New List(Of Integer)()
            For Each oField As Field In _fields
                fieldIDs.Add(oField.ID)
            Next

            '//get the dictionary of translated labels
            Dim oTranslations As Translations = New Translations(Me._connectionString, Me._currentuserID)
            ' The returned dictionary is keyed by record ID; with no fields the ID list is empty,
            ' and the call is still made.
            _dictTranslationRecordIdLabel_Fields = oTranslations.GetTranslationDictionaryByObjectName(translateToLanguageID, "Field", fieldIDs)

            '//set the translations for the objects
            For Each oField As Field In _fields
                If _dictTranslationRecordIdLabel_Fields.ContainsKey(oField.ID) Then oField.Label = _dictTranslationRecordIdLabel_Fields(oField.ID).Label
            Next

            '//set translation for fields in htfields
            Dim fieldKey As Object
            Dim oFieldT As Field
            ' Only the Field objects change, not the hashtable, so enumerating Keys while
            ' assigning labels is allowed; both keys of a field point to the same instance already
            ' updated above.
            For Each fieldKey In _htfields.Keys
                oFieldT = CType(_htfields(fieldKey), Field)
                If oFieldT IsNot Nothing Then
                    If _dictTranslationRecordIdLabel_Fields.ContainsKey(oFieldT.ID) Then oFieldT.Label = _dictTranslationRecordIdLabel_Fields(oFieldT.ID).Label
                End If
            Next


        End If

    End Sub

    ''' <summary>
    ''' Matches by name regardless of letter case, because the keys were stored lowercased.
    ''' </summary>
    Public Function HasField(fieldName As String) As Boolean
        Return _htfields.ContainsKey(LCase(fieldName))
    End Function


    ''' <summary>
    ''' Returns Nothing instead of throwing when the name is unknown. A numeric string does not find
    ''' a field by ID; the Integer overload does that.
    ''' </summary>
    Public Function GetField(fieldname As String) As Field

        '//check if fieldname exists in the hashtable
        If _htfields.ContainsKey(LCase(fieldname)) Then
            '//get the field object from the hashtable
            Dim oField As Field = CType(_htfields(LCase(fieldname)), Field)
            Return oField
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Looks up the Integer key added for each field; returns Nothing when it is absent.
    ''' </summary>
    Public Function GetField(fieldID As Integer) As Field

        '//check if fieldID exists in the hashtable
        If _htfields.ContainsKey(fieldID) Then
            '//get the field object from the hashtable
            Dim oField As Field = CType(_htfields(fieldID), Field)
            Return oField
        Else
            Return Nothing
        End If

    End Function


    ''' <summary>
    ''' Returns the cached label once it is non-empty and was looked up for the same language: a
    ''' call with language 2 giving "X" makes a later call with language 3 look its label up
    ''' again. If both label and translation are empty, the database is queried on every
    ''' call.
    ''' </summary>
    Public Function GetTranslatedLabel(translateToLanguageID As Integer) As String
        If Len(Trim(_translatedLabel)) = 0 OrElse _translatedLanguageID <> translateToLanguageID Then
            _translatedLanguageID = translateToLanguageID
            ' Falls back to the untranslated label when no translation row exists for this ID.
            _translatedLabel = _label

            '//get the dictionary of translated labels
            Dim ids As List(Of Integer) = New List(Of Integer)()
            ids.Add(_ID)
            Dim oTranslations As Translations = New Translations(Me._connectionString, Me._currentuserID)

            Dim dTranslationRecordIdLabel As Dictionary(Of Integer, Translations.TranslationLabel) = oTranslations.GetTranslationDictionaryByObjectName(translateToLanguageID, "Object", ids)
            If dTranslationRecordIdLabel.ContainsKey(_ID) Then _translatedLabel = dTranslationRecordIdLabel(_ID).Label

        End If

        Return _translatedLabel
    End Function

    ''' <summary>
    ''' Follows the same pattern as GetTranslatedLabel, with its own cache and its own query; the
    ''' two methods do not share the dictionary, so calling both makes two round trips.
    ''' </summary>
    Public Function GetTranslatedPluralLabel(translateToLanguageID As Integer) As String
        If Len(Trim(_translatedPluralLabel)) = 0 OrElse _translatedPluralLanguageID <> translateToLanguageID Then
            _translatedPluralLanguageID = translateToLanguageID
            _translatedPluralLabel = _pluralLabel
            '//get the dictionary of translated labels
            Dim ids As List(Of Integer) = New List(Of Integer)()
            ids.Add(_ID)
            Dim oTranslations As Translations = New Translations(Me._connectionString, Me._currentuserID)

            Dim dTranslationRecordIdLabel As Dictionary(Of Integer, Translations.TranslationLabel) = oTranslations.GetTranslationDictionaryByObjectName(translateToLanguageID, "Object", ids)
            If dTranslationRecordIdLabel.ContainsKey(_ID) Then _translatedPluralLabel = dTranslationRecordIdLabel(_ID).PluralLabel

        End If

        Return _translatedPluralLabel
    End Function


#End Region


End Class
