Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.Caching
''' <summary>
''' Holds one language record in memory. Its read-only fields (ID, GuID, the audit IDs and dates,
''' IsDeleted and the three name columns) are set only by LoadDataRow, so an object built with the
''' two-argument constructor keeps ID 0 until a row is loaded into it.
''' </summary>
Public Class Language
    Inherits Libraries.BaseBal


    Private _connection As New SqlConnection
    ''' <summary>
    ''' The connection string and current user ID are passed to the Languages and Translations
    ''' instances that OnLoad and GetTranslatedLabel create for each call.
    ''' </summary>
    Private _connectionString As String = ""
    Private _currentuserID As Integer = 0

    Private _ID As Integer = 0
    Private _guID As String = ""
    Private _name As String = ""
    Private _description As String = ""
    Private _ownerID As Integer = 0
    Private _createdByID As Integer = 0
    Private _lastModifiedByID As Integer = 0
    ''' <summary>
    ''' Defaults to the time of construction in UTC and is replaced only when the row's column is
    ''' not null.
    ''' </summary>
    Private _createdDate As DateTime = DateTime.UtcNow
    Private _lastModifiedDate As DateTime = DateTime.UtcNow
    Private _isActive As Boolean = False
    Private _isDeleted As Boolean = False
    Private _label As String = ""

    ''' <summary>
    ''' These display names are filled only from the row's owner__Name, createdBy__Name and
    ''' lastModifiedBy__Name columns. They stay empty until LoadDataRow runs.
    ''' </summary>
    Private _owner__Name As String = ""
    Private _createdBy__Name As String = ""
    Private _lastModifiedBy__Name As String = ""
    ''' <summary>
    ''' Cache for GetTranslatedLabel. An empty or blank value means the lookup has not produced a
    ''' result yet.
    ''' </summary>
    Private _translatedLabel As String = ""
    Private _translatedLanguageID As Integer = 0

    Public ReadOnly Property ID As Integer
        Get
            Return _ID
        End Get
    End Property

    Public ReadOnly Property GuID As String
        Get
            Return _guID
        End Get
    End Property

    Public Property Name As String
        Get
            Return _name
        End Get
        Set(value As String)
            _name = value
        End Set
    End Property

    Public Property Description As String
        Get
            Return _description
        End Get
        Set(value As String)
            _description = value
        End Set
    End Property

    Public Property OwnerID As Integer
        Get
            Return _ownerID
        End Get
        Set(value As Integer)
            _ownerID = value
        End Set
    End Property

    Public ReadOnly Property CreatedByID As Integer
        Get
            Return _createdByID
        End Get

    End Property

    Public ReadOnly Property LastModifiedByID As Integer
        Get
            Return _lastModifiedByID
        End Get

    End Property

    Public ReadOnly Property CreatedDate As DateTime
        Get
            Return _createdDate
        End Get

    End Property

    Public ReadOnly Property LastModifiedDate As DateTime
        Get
            Return _lastModifiedDate
        End Get

    End Property

    Public Property IsActive As Boolean
        Get
            Return _isActive
        End Get
        Set(value As Boolean)
            _isActive = value
        End Set
    End Property

    Public ReadOnly Property IsDeleted As Boolean
        Get
            Return _isDeleted
        End Get

    End Property

    Public Property Label As String
        Get
            Return _label
        End Get
        Set(value As String)
            _label = value
        End Set
    End Property

    Public ReadOnly Property Owner__Name As String
        Get
            Return _owner__Name
        End Get

    End Property

    Public ReadOnly Property CreatedBy__Name As String
        Get
            Return _createdBy__Name
        End Get

    End Property

    Public ReadOnly Property LastModifiedBy__Name As String
        Get
            Return _lastModifiedBy__Name
        End Get

    End Property

    Public Sub New(connectionString As String, currentuserID As Integer)
        _connection = New SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID

    End Sub

    ''' <summary>
    ''' Loads the record at once. If no row matches, ID is reset to 0, so callers can test ID = 0
    ''' for "not found".
    ''' </summary>
    Public Sub New(ID As Integer, connectionString As String, currentuserID As Integer)
        _connection = New SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID
        _ID = ID
        OnLoad()
    End Sub

    ''' <summary>
    ''' Fetches the row through Languages.GetLanguage, which returns Nothing when no row matches.
    ''' </summary>
    Private Sub OnLoad()
        Dim dr As DataRow
        Dim myLanguages As New Bals.Languages(_connectionString, _currentuserID)

        dr = myLanguages.GetLanguage(_ID)
        If dr IsNot Nothing Then
            LoadDataRow(dr)
        Else
            _ID = 0
        End If
    End Sub
    ''' <summary>
    ''' Every column read here must exist in the row, or the DataRow indexer throws. Numeric, date
    ''' and boolean fields are overwritten only when the column holds a usable value, so a null
    ''' keeps the earlier value (0, False or the construction time on a fresh object). String
    ''' columns are trimmed, and a null becomes an empty string through ToString.
    ''' </summary>
    Public Sub LoadDataRow(dr As DataRow)
        ' A null id fails IsNumeric, so _ID keeps the value the constructor gave it.
        If IsNumeric(dr("id")) = True Then
            _ID = CInt(dr("id"))
        End If
        _guID = Trim(dr("guID").ToString)
        _name = Trim(dr("name").ToString)
        _description = Trim(dr("description").ToString)
        If IsNumeric(dr("ownerID")) = True Then
            _ownerID = CInt(dr("ownerID"))
        End If
        If IsNumeric(dr("createdByID")) = True Then
            _createdByID = CInt(dr("createdByID"))
        End If
        If IsNumeric(dr("lastModifiedByID")) = True Then
            _lastModifiedByID = CInt(dr("lastModifiedByID"))
        End If
        If Not IsDBNull(dr("createdDate")) Then
            _createdDate = CDate(dr("createdDate"))
        End If
        If Not IsDBNull(dr("lastModifiedDate")) Then
            _lastModifiedDate = CDate(dr("lastModifiedDate"))
        End If
        If Not IsDBNull(dr("isActive")) Then
            _isActive = CBool(dr("isActive"))
        End If
        If Not IsDBNull(dr("isDeleted")) Then
            _isDeleted = CBool(dr("isDeleted"))
        End If
        _label = Trim(dr("label").ToString)

        _owner__Name = Trim(dr("owner__Name").ToString)
        _createdBy__Name = Trim(dr("createdBy__Name").ToString)
        _lastModifiedBy__Name = Trim(dr("lastModifiedBy__Name").ToString)

    End Sub

    ''' <summary>
    ''' The first non-blank result is cached with its language. Later calls for the same
    ''' translateToLanguageID return it, and a call asking for another language looks it up
    ''' again. When no translation exists for this record's ID, the result falls
    ''' back to Label. If Label is also blank, the cache stays blank and the lookup runs again on
    ''' the next call.
    ''' </summary>
    Public Function GetTranslatedLabel(translateToLanguageID As Integer) As String
        If Len(Trim(_translatedLabel)) = 0 OrElse _translatedLanguageID <> translateToLanguageID Then
            _translatedLanguageID = translateToLanguageID
            _translatedLabel = _label
            Dim myObjectIDs As New List(Of Integer)
            myObjectIDs.Add(_ID)
            Dim myTranslations As New Bals.Translations(_connectionString, _currentuserID)
            ' Asks only for this one record's ID under the object name "Language". The returned
            ' dictionary is keyed by record ID, which is why _ID is then tested with ContainsKey.
            Dim myTranslationLabels As Dictionary(Of Integer, Bals.Translations.TranslationLabel) = myTranslations.GetTranslationDictionaryByObjectName(translateToLanguageID, "Language", myObjectIDs)
            If myTranslationLabels.ContainsKey(_ID) = True Then
                _translatedLabel = myTranslationLabels(_ID).Label
            End If
        End If
        Return _translatedLabel
    End Function
End Class
