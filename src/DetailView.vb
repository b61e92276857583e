''' <summary>
''' Bal for DetailView
''' </summary>
Public Class DetailView
    Inherits Libraries.BaseBal
    ''' <summary>
    ''' Each constructor replaces this initial connection with one built from the caller's
    ''' connection string.
    ''' </summary>
    Private _connection As New SqlClient.SqlConnection
    Private _connectionString As String = ""
    ''' <summary>
    ''' Passed on to every manager this class creates (DetailViews, Translations), so lookups run on
    ''' behalf of the same user.
    ''' </summary>
    Private _currentuserID As Integer = 0
    ' von der Datenbank kommende Eigenschaften
    Private _ID As Integer = 0
    Private _guID As String = ""
    Private _name As String = ""
    Private _description As String = ""
    Private _ownerID As Integer = 0
    Private _createdByID As Integer = 0
    Private _lastModifiedByID As Integer = 0
    ''' <summary>
    ''' Both dates default to the UTC time the object was built, and keep that value when the row's
    ''' date column is DBNull or no row is found.
    ''' </summary>
    Private _createdDate As DateTime = DateTime.UtcNow
    Private _lastModifiedDate As DateTime = DateTime.UtcNow
    Private _isActive As Boolean = False
    Private _isDeleted As Boolean = False
    Private _label As String = ""
    Private _objectID As Integer = 0
    Private _componentID As Integer = 0
    Private _isDefault As Boolean = False
    Private _isSystem As Boolean = False
    Private _object__GuID As String = ""
    Private _object__Name As String = ""
    Private _object__Label As String = ""
    Private _object__PluralLabel As String = ""
    Private _component__GuID As String = ""
    Private _component__Name As String = ""
    Private _component__Label As String = ""
    Private _owner__GuID As String = ""
    Private _owner__Name As String = ""
    Private _createdBy__GuID As String = ""
    Private _createdBy__Name As String = ""
    Private _lastModifiedBy__GuID As String = ""
    Private _lastModifiedBy__Name As String = ""
    ''' <summary>
    ''' Cache for GetTranslatedLabel: an empty or blank value means no lookup has been done yet.
    ''' </summary>
    Private _translatedLabel As String = ""
    Private _translatedLanguageID As Integer = 0
#Region "Properties"
    ReadOnly Property ID As Integer
        Get
            Return _ID
        End Get
    End Property
    ReadOnly Property GuID As String
        Get
            Return _guID
        End Get
    End Property
    Property Name As String
        Get
            Return _name
        End Get
        Set(value As String)
            _name = value
        End Set
    End Property
    Property Description As String
        Get
            Return _description
        End Get
        Set(value As String)
            _description = value
        End Set
    End Property
    Property OwnerID As Integer
        Get
            Return _ownerID
        End Get
        Set(value As Integer)
            _ownerID = value
        End Set
    End Property
    ReadOnly Property CreatedByID As Integer
        Get
            Return _createdByID
        End Get
    End Property
    ReadOnly Property LastModifiedByID As Integer
        Get
            Return _lastModifiedByID
        End Get
    End Property
    ReadOnly Property CreatedDate As DateTime
        Get
            Return _createdDate
        End Get
    End Property
    ReadOnly Property LastModifiedDate As DateTime
        Get
            Return _lastModifiedDate
        End Get
    End Property
    Property IsActive As Boolean
        Set(value As Boolean)
            _isActive = value
        End Set
        Get
            Return _isActive
        End Get
    End Property
    ReadOnly Property IsDeleted As Boolean
        Get
            Return _isDeleted
        End Get
    End Property
    Property Label As String
        Get
            Return _label
        End Get
        Set(value As String)
            _label = value
        End Set
    End Property
    Property ObjectID As Integer
        Get
            Return _objectID
        End Get
        Set(value As Integer)
            _objectID = value
        End Set
    End Property
    Property ComponentID As Integer
        Get
            Return _componentID
        End Get
        Set(value As Integer)
            _componentID = value
        End Set
    End Property
    Property IsDefault As Boolean
        Get
            Return _isDefault
        End Get
        Set(value As Boolean)
            _isDefault = value
        End Set
    End Property
    Property IsSystem As Boolean
        Get
            Return _isSystem
        End Get
        Set(value As Boolean)
            _isSystem = value
        End Set
    End Property
    ReadOnly Property Object__GuID As String
        Get
            Return _object__GuID
        End Get
    End Property
    ReadOnly Property Object__Name As String
        Get
            Return _object__Name
        End Get
    End Property
    ReadOnly Property Object__Label As String
        Get
            Return _object__Label
        End Get
    End Property
    ReadOnly Property Object__PluralLabel As String
        Get
            Return _object__PluralLabel
        End Get
    End Property
    ReadOnly Property Component__GuID As String
        Get
            Return _component__GuID
        End Get
    End Property
    ReadOnly Property Component__Name As String
        Get
            Return _component__Name
        End Get
    End Property
    ReadOnly Property Component__Label As String
        Get
            Return _component__Label
        End Get
    End Property
    ReadOnly Property Owner__GuID As String
        Get
            Return _owner__GuID
        End Get
    End Property
    ReadOnly Property Owner__Name As String
        Get
            Return _owner__Name
        End Get
    End Property
    ReadOnly Property CreatedBy__GuID As String
        Get
            Return _createdBy__GuID
        End Get
    End Property
    ReadOnly Property CreatedBy__Name As String
        Get
            Return _createdBy__Name
        End Get
    End Property
    ReadOnly Property LastModifiedBy__GuID As String
        Get
            Return _lastModifiedBy__GuID
        End Get
    End Property
    ReadOnly Property LastModifiedBy__Name As String
        Get
            Return _lastModifiedBy__Name
        End Get
    End Property
#End Region
    ''' <summary>
    ''' Builds an empty instance without touching the database: ID stays 0 and every field keeps its
    ''' default.
    ''' </summary>
    Public Sub New(ByVal connectionString As String, ByVal currentuserID As Integer)
        _connection = New SqlClient.SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID
    End Sub
    ''' <summary>
    ''' The connection string, user and ID must be assigned before OnLoad runs, because OnLoad reads
    ''' all three to query the record.
    ''' </summary>
    Public Sub New(ByVal ID As Integer, ByVal connectionString As String, ByVal currentuserID As Integer)
        _connection = New SqlClient.SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID
        _ID = ID
        OnLoad()
    End Sub
    ''' <summary>
    ''' Fills every field from the single row returned for _ID by the DetailViews manager. If no row
    ''' comes back, _ID is reset to 0, so callers can test ID = 0 to detect a missing record while
    ''' the other fields keep their defaults.
    ''' </summary>
    Private Sub OnLoad()
        Dim detailViewMgr As New Bals.DetailViews(_connectionString, _currentuserID)
        Dim dRow As DataRow = detailViewMgr.GetDetailView(_ID)
        If dRow IsNot Nothing Then
            ' Text columns go through ToString and Trim, so a DBNull value becomes an empty string
            ' rather than raising an error.
            _guID = Trim(dRow.Item("guID").ToString)
            _name = Trim(dRow.Item("name").ToString)
            _description = Trim(dRow.Item("description").ToString)
            ' IsNumeric is False for DBNull, so a null foreign key leaves the field at 0. The
            ' assignment from Object to Integer relies on implicit late-bound conversion.
            If IsNumeric(dRow.Item("ownerID")) Then
                _ownerID = dRow.Item("ownerID")
            End If
            If IsNumeric(dRow.Item("createdByID")) Then
                _createdByID = dRow.Item("createdByID")
            End If
            If IsNumeric(dRow.Item("lastModifiedByID")) Then
                _lastModifiedByID = dRow.Item("lastModifiedByID")
            End If
            ' Dates and flags are guarded with IsDBNull instead of IsNumeric, since their values
            ' are not numbers.
            If Not IsDBNull(dRow.Item("createdDate")) Then
                _createdDate = dRow.Item("createdDate")
            End If
            If Not IsDBNull(dRow.Item("lastModifiedDate")) Then
                _lastModifiedDate = dRow.Item("lastModifiedDate")
            End If
            If Not IsDBNull(dRow.Item("isActive")) Then
                _isActive = dRow.Item("isActive")
            End If
            If Not IsDBNull(dRow.Item("isDeleted")) Then
                _isDeleted = dRow.Item("isDeleted")
            End If
            _label = Trim(dRow.Item("label").ToString)
            If IsNumeric(dRow.Item("objectID")) Then
                _objectID = dRow.Item("objectID")
            End If
            If IsNumeric(dRow.Item("componentID")) Then
                _componentID = dRow.Item("componentID")
            End If
            If Not IsDBNull(dRow.Item("isDefault")) Then
                _isDefault = dRow.Item("isDefault")
            End If
            If Not IsDBNull(dRow.Item("isSystem")) Then
                _isSystem = dRow.Item("isSystem")
            End If
            ' These joined columns must exist in the returned row, or Item throws an
            ' ArgumentException. Missing values become empty strings.
            _object__GuID = Trim(dRow.Item("object__GuID").ToString)
            _object__Name = Trim(dRow.Item("object__Name").ToString)
            _object__Label = Trim(dRow.Item("object__Label").ToString)
            _object__PluralLabel = Trim(dRow.Item("object__PluralLabel").ToString)
            _component__GuID = Trim(dRow.Item("component__GuID").ToString)
            _component__Name = Trim(dRow.Item("component__Name").ToString)
            _component__Label = Trim(dRow.Item("component__Label").ToString)
            _owner__GuID = Trim(dRow.Item("owner__GuID").ToString)
            _owner__Name = Trim(dRow.Item("owner__Name").ToString)
            _createdBy__GuID = Trim(dRow.Item("createdBy__GuID").ToString)
            _createdBy__Name = Trim(dRow.Item("createdBy__Name").ToString)
            _lastModifiedBy__GuID = Trim(dRow.Item("lastModifiedBy__GuID").ToString)
            _lastModifiedBy__Name = Trim(dRow.Item("lastModifiedBy__Name").ToString)

        Else
            ' 0 marks the record as not found.
            _ID = 0

        End If
    End Sub
    ''' <summary>
    ''' Computes the label once per language and then returns the cache. A later call with a
    ''' different language ID looks the label up again. If the stored label is blank and no translation exists, the cache stays blank and the lookup repeats on
    ''' every call.
    ''' </summary>
    Public Function GetTranslatedLabel(ByVal translateToLanguageID As Integer) As String
        If Len(Trim(_translatedLabel)) = 0 OrElse _translatedLanguageID <> translateToLanguageID Then
            _translatedLanguageID = translateToLanguageID
            ' The untranslated label is the fallback whenever the dictionary has no entry for this
            ' record.
            _translatedLabel = _label

            ' Objekte initialisieren und Übersetzung auslesen
            Dim tmpIDs As New List(Of Integer)
            ' The translation manager takes a list of record IDs and returns a dictionary keyed by
            ' ID. Here it is asked for this one record only.
            tmpIDs.Add(_ID)
            Dim translationMgr As New Translations(_connectionString, _currentuserID)
            Dim translationDic As Dictionary(Of Integer, Translations.TranslationLabel) = translationMgr.GetTranslationDictionaryByObjectName(translateToLanguageID, "DetailView", tmpIDs)
            ' Without this check, a missing translation would make Item throw a
            ' KeyNotFoundException.
            If translationDic.ContainsKey(_ID) Then
                _translatedLabel = translationDic.Item(_ID).Label
            End If
        End If
        Return _translatedLabel
    End Function
End Class
