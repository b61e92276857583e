Imports Core.Libraries
''' <summary>
''' Snapshot of one report type. The ID constructor reads the row through ReportTypes.GetReportType
''' and copies its columns into fields. The audit fields, GuID and IsDeleted are read-only and are
''' set only by that load.
''' </summary>
Public Class ReportType
    Inherits BaseBal
#Region " Properties "

    Private _connection As New SqlClient.SqlConnection()
    Private _connectionString As String = ""
    Private _currentuserID As Integer = 0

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
    ''' Both dates default to the time the object was built (UTC). An unloaded instance, or a row
    ''' with NULL dates, therefore reports its construction time.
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
    Private _label As String = ""
    Public Property Label() As String
        Get
            Return _label
        End Get
        Set(ByVal value As String)
            _label = value
        End Set
    End Property
    Private _order As Integer = 0
    Public Property Order() As Integer
        Get
            Return _order
        End Get
        Set(ByVal value As Integer)
            _order = value
        End Set
    End Property

    ''' <summary>
    ''' Display names of the owner, creator and last modifier, taken from the row's owner__Name,
    ''' createdBy__Name and lastModifiedBy__Name columns.
    ''' </summary>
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

#Region " Constructors "

    ''' <summary>
    ''' Builds an empty instance with ID 0 and does not touch the database.
    ''' </summary>
    Public Sub New(ByVal connectionString As String, ByVal currentuserID As Integer)
        MyBase.New()
        Me._connection = New SqlClient.SqlConnection(connectionString)
        Me._connectionString = connectionString
        Me._currentuserID = currentuserID
    End Sub
    ''' <summary>
    ''' Loads the row at once. If no report type has this ID, ID is reset to 0, which callers can
    ''' test to detect a missing record.
    ''' </summary>
    Public Sub New(ByVal ID As Integer, ByVal connectionString As String, ByVal currentuserID As Integer)
        MyBase.New()
        Me._connection = New SqlClient.SqlConnection(connectionString)
        Me._connectionString = connectionString
        Me._currentuserID = currentuserID
        Me._ID = ID
        OnLoad()
    End Sub
    Private Sub OnLoad()
        Dim myBE As New ReportTypes(_connectionString, _currentuserID)
        Dim d As DataRow = myBE.GetReportType(_ID)
        If d IsNot Nothing Then
            ' Text columns pass through ToString and Trim, so NULL becomes "" and surrounding
            ' spaces are removed.
            _guID = Trim(d("guID").ToString())
            _name = Trim(d("name").ToString())
            _description = Trim(d("description").ToString())
            ' IsNumeric rejects NULL and non-numeric values, which leaves the default of 0 in
            ' place.
            If IsNumeric(d("ownerID")) Then
                _ownerID = d("ownerID")
            End If
            If IsNumeric(d("createdByID")) Then
                _createdByID = d("createdByID")
            End If
            If IsNumeric(d("lastModifiedByID")) Then
                _lastModifiedByID = d("lastModifiedByID")
            End If
            ' Dates and flags are copied only when not NULL; otherwise the field defaults stay.
            If Not IsDBNull(d("createdDate")) Then
                _createdDate = d("createdDate")
            End If
            If Not IsDBNull(d("lastModifiedDate")) Then
                _lastModifiedDate = d("lastModifiedDate")
            End If
            If Not IsDBNull(d("isActive")) Then
                _isActive = d("isActive")
            End If
            If Not IsDBNull(d("isDeleted")) Then
                _isDeleted = d("isDeleted")
            End If
            If IsNumeric(d("order")) Then
                _order = d("order")
            End If
            _label = Trim(d("label").ToString())

            _owner__Name = Trim(d("owner__Name").ToString())
            _createdBy__Name = Trim(d("createdBy__Name").ToString())
            _lastModifiedBy__Name = Trim(d("lastModifiedBy__Name").ToString())

        Else
            _ID = 0
        End If
    End Sub

#End Region

#Region " Methods "

    ''' <summary>
    ''' Cache shared by every GetTranslatedLabel call on this instance.
    ''' </summary>
    Private _translatedLabel As String = ""
    Private _translatedLanguageID As Integer = 0
    ''' <summary>
    ''' Looks up this type's ID among the "ReportType" translations for the given language, falling
    ''' back to Label. The first non-blank result is cached and returned on later calls for the
    ''' same language. If Label is blank and no translation exists, the cache stays empty and
    ''' the lookup repeats on the next call.
    ''' </summary>
    Public Function GetTranslatedLabel(ByVal translateToLanguageID As Integer) As String
        If Len(Trim(_translatedLabel)) = 0 OrElse _translatedLanguageID <> translateToLanguageID Then
            _translatedLanguageID = translateToLanguageID
            _translatedLabel = _label
            Dim objectIDs As New List(Of Integer)
            objectIDs.Add(_ID)
            Dim myBE As New Translations(_connectionString, _currentuserID)
            Dim dic As Dictionary(Of Integer, Translations.TranslationLabel) = myBE.GetTranslationDictionaryByObjectName(translateToLanguageID, "ReportType", objectIDs)
            ' With no entry for this ID, the untranslated label stays in the cache.
            If dic.ContainsKey(_ID) Then
                _translatedLabel = dic(_ID).Label
            End If
        End If
        Return _translatedLabel
    End Function

#End Region

End Class
