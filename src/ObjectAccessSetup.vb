Imports System.Data
Imports System.Data.SqlClient
Imports Core.Enums
Imports Core.Libraries
Imports Core.Logics
''' <summary>
''' Holds one sharing rule read by ID: records of the record type in ObjectID that match the
''' criteria in CriteriaID are shared with the group in ShareToGroupID, with write access when
''' IsWriteAllowed is True. Unlike Object, it has no public row loader and loads no child records.
''' </summary>
Public Class ObjectAccessSetup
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
    ''' Keep the construction time in UTC when the row's date column is DBNull.
    ''' </summary>
    Private _createdDate As Date = Date.UtcNow
    Private _lastModifiedDate As Date = Date.UtcNow
    Private _isActive As Boolean = False
    Private _isDeleted As Boolean = False

    'StartFeature:ObjectAccessSetup
    Private _isSystem As Boolean = False
    Private _label As String = ""
    Private _objectID As Integer = 0
    Private _criteriaID As Integer = 0
    Private _shareToGroupID As Integer = 0
    Private _isWriteAllowed As Boolean = False
    ''' <summary>
    ''' Criteria text and its parameters as stored in the row; this class only carries them as
    ''' strings and does not parse or run them.
    ''' </summary>
    Private _criteriaSQLString As String = ""
    Private _criteriaSQLParams As String = ""

    ''' <summary>
    ''' Display values read from the row alongside the IDs above. They are read-only here, and no
    ''' setter changes them when ObjectID, CriteriaID, ShareToGroupID or OwnerID is reassigned, so
    ''' after an edit they can disagree with the IDs.
    ''' </summary>
    Private _object__GuID As String = ""
    Private _object__Name As String = ""
    Private _object__Label As String = ""
    Private _object__PluralLabel As String = ""
    Private _criteria__Name As String = ""
    Private _criteria__Condition As String = ""
    Private _shareToGroup__GuID As String = ""
    Private _shareToGroup__Name As String = ""
    Private _owner__GuID As String = ""
    Private _owner__Name As String = ""
    Private _createdBy__GuID As String = ""
    Private _createdBy__Name As String = ""
    Private _lastModifiedBy__GuID As String = ""
    Private _lastModifiedBy__Name As String = ""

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
    Public Property IsSystem() As Boolean
        Get
            Return _isSystem
        End Get
        Set(ByVal value As Boolean)
            _isSystem = value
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
    Public Property ObjectID() As Integer
        Get
            Return _objectID
        End Get
        Set(ByVal value As Integer)
            _objectID = value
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
    Public Property ShareToGroupID() As Integer
        Get
            Return _shareToGroupID
        End Get
        Set(ByVal value As Integer)
            _shareToGroupID = value
        End Set
    End Property
    ''' <summary>
    ''' Stays False when the row's isWriteAllowed column is DBNull, so a null value shares without
    ''' write access.
    ''' </summary>
    Public Property IsWriteAllowed() As Boolean
        Get
            Return _isWriteAllowed
        End Get
        Set(ByVal value As Boolean)
            _isWriteAllowed = value
        End Set
    End Property
    Public Property CriteriaSQLString() As String
        Get
            Return _criteriaSQLString
        End Get
        Set(ByVal value As String)
            _criteriaSQLString = value
        End Set
    End Property
    Public Property CriteriaSQLParams() As String
        Get
            Return _criteriaSQLParams
        End Get
        Set(ByVal value As String)
            _criteriaSQLParams = value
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
    Public ReadOnly Property ShareToGroup__GuID() As String
        Get
            Return _shareToGroup__GuID
        End Get
    End Property
    Public ReadOnly Property ShareToGroup__Name() As String
        Get
            Return _shareToGroup__Name
        End Get
    End Property
    Public ReadOnly Property Owner__GuID() As String
        Get
            Return _owner__GuID
        End Get
    End Property
    Public ReadOnly Property Owner__Name() As String
        Get
            Return _owner__Name
        End Get
    End Property
    Public ReadOnly Property CreatedBy__GuID() As String
        Get
            Return _createdBy__GuID
        End Get
    End Property
    Public ReadOnly Property CreatedBy__Name() As String
        Get
            Return _createdBy__Name
        End Get
    End Property
    Public ReadOnly Property LastModifiedBy__GuID() As String
        Get
            Return _lastModifiedBy__GuID
        End Get
    End Property
    Public ReadOnly Property LastModifiedBy__Name() As String
        Get
            Return _lastModifiedBy__Name
        End Get
    End Property
    'EndFeature:ObjectAccessSetup

#End Region

#Region " New "

    ''' <summary>
    ''' Leaves ID at 0 and every value at its default; nothing is read from the database.
    ''' </summary>
    Public Sub New(connectionString As String, currentuserID As Integer)
        MyBase.New()

        '//set values
        _connection = New SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID
    End Sub

    ''' <summary>
    ''' ID is set before OnLoad because OnLoad uses it as the lookup key.
    ''' </summary>
    Public Sub New(ID As Integer, connectionString As String, currentuserID As Integer)
        MyBase.New()

        '//set values
        _connection = New SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID
        _ID = ID
        OnLoad()
    End Sub

#End Region

#Region " Methods "

    ''' <summary>
    ''' Fetches the row through ObjectAccessSetups.GetObjectAccessSetup. The id column is never
    ''' read, so on success _ID stays the value passed in; when no row comes back, _ID becomes 0 and
    ''' all other values keep their defaults. Every column read below must exist in the row, or the
    ''' indexer throws.
    ''' </summary>
    Private Sub OnLoad()

        '//create the ObjectAccessSetups object
        Dim oobjectaccesssetups As New ObjectAccessSetups(_connectionString, _currentuserID)
        Dim dr As DataRow = oobjectaccesssetups.GetObjectAccessSetup(_ID)
        If dr IsNot Nothing Then

            '//set values
            _guID = Trim(dr("guID").ToString)
            _name = Trim(dr("name").ToString)
            _description = Trim(dr("description").ToString)

            ' IsNumeric is False for DBNull, so a null owner leaves OwnerID at 0; the same test
            ' guards each integer column below.
            Dim _isNumeric As Boolean = IsNumeric(dr("ownerID"))
            If _isNumeric Then _ownerID = CInt(dr("ownerID"))

            _isNumeric = IsNumeric(dr("createdByID"))
            If _isNumeric Then _createdByID = CInt(dr("createdByID"))

            _isNumeric = IsNumeric(dr("lastModifiedByID"))
            If _isNumeric Then _lastModifiedByID = CInt(dr("lastModifiedByID"))

            If Not IsDBNull(dr("createdDate")) Then _createdDate = CDate(dr("createdDate"))
            If Not IsDBNull(dr("lastModifiedDate")) Then _lastModifiedDate = CDate(dr("lastModifiedDate"))

            ' CBool runs only on non-null values, so a null flag stays False.
            If Not IsDBNull(dr("isActive")) Then _isActive = CBool(dr("isActive"))
            If Not IsDBNull(dr("isDeleted")) Then _isDeleted = CBool(dr("isDeleted"))

            'StartFeature:ObjectAccessSetup
            If Not IsDBNull(dr("isSystem")) Then _isSystem = CBool(dr("isSystem"))
            _label = Trim(dr("label").ToString)

            ' An objectID of DBNull leaves ObjectID at 0, as with criteriaID and shareToGroupID.
            _isNumeric = IsNumeric(dr("objectID"))
            If _isNumeric Then _objectID = CInt(dr("objectID"))

            _isNumeric = IsNumeric(dr("criteriaID"))
            If _isNumeric Then _criteriaID = CInt(dr("criteriaID"))

            _isNumeric = IsNumeric(dr("shareToGroupID"))
            If _isNumeric Then _shareToGroupID = CInt(dr("shareToGroupID"))

            If Not IsDBNull(dr("isWriteAllowed")) Then _isWriteAllowed = CBool(dr("isWriteAllowed"))

            ' ToString turns DBNull into an empty string, so null criteria text reads as "" rather
            ' than Nothing; Trim also strips surrounding spaces from the stored text.
            _criteriaSQLString = Trim(dr("criteriaSQLString").ToString)
            _criteriaSQLParams = Trim(dr("criteriaSQLParams").ToString)

            ' Lookup columns are trimmed like the others, and a null joined value becomes an empty
            ' string.
            _object__GuID = Trim(dr("object__GuID").ToString)
            _object__Name = Trim(dr("object__Name").ToString)
            _object__Label = Trim(dr("object__Label").ToString)
            _object__PluralLabel = Trim(dr("object__PluralLabel").ToString)
            _criteria__Name = Trim(dr("criteria__Name").ToString)
            _criteria__Condition = Trim(dr("criteria__Condition").ToString)
            _shareToGroup__GuID = Trim(dr("shareToGroup__GuID").ToString)
            _shareToGroup__Name = Trim(dr("shareToGroup__Name").ToString)
            _owner__GuID = Trim(dr("owner__GuID").ToString)
            _owner__Name = Trim(dr("owner__Name").ToString)
            _createdBy__GuID = Trim(dr("createdBy__GuID").ToString)
            _createdBy__Name = Trim(dr("createdBy__Name").ToString)
            _lastModifiedBy__GuID = Trim(dr("lastModifiedBy__GuID").ToString)
            _lastModifiedBy__Name = Trim(dr("lastModifiedBy__Name").ToString)
            'EndFeature:ObjectAccessSetup
        Else
            ' A zero ID tells callers that the requested rule was not found.
            _ID = 0
        End If

    End Sub


    ''' <summary>
    ''' Cache for GetTranslatedLabel; empty means no label has been found yet.
    ''' </summary>
    Private _translatedLabel As String = ""
    Private _translatedLanguageID As Integer = 0
    'StartFeature:ObjectAccessSetup
    Public Function GetTranslatedLabel(translateToLanguageID As Integer) As String
        ' Trimmed length 0 covers both the initial empty cache and a label made only of spaces.
        If Len(Trim(_translatedLabel)) = 0 OrElse _translatedLanguageID <> translateToLanguageID Then
            _translatedLanguageID = translateToLanguageID
            _translatedLabel = _label

            '//get the dictionary of translated labels
            Dim ids As List(Of Integer) = New List(Of Integer)()
            ids.Add(_ID)
            Dim oTranslations As Translations = New Translations(Me._connectionString, Me._currentuserID)

            ' For an instance not loaded from the database, _ID is 0, and the lookup asks for
            ' record 0.
            Dim dTranslationRecordIdLabel As Dictionary(Of Integer, Translations.TranslationLabel) = oTranslations.GetTranslationDictionaryByObjectName(translateToLanguageID, "ObjectAccessSetup", ids)
            If dTranslationRecordIdLabel.ContainsKey(_ID) Then _translatedLabel = dTranslationRecordIdLabel(_ID).Label

        End If

        Return _translatedLabel
    End Function
    'EndFeature:ObjectAccessSetup

#End Region


End Class
