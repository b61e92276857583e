Imports System.Data.SqlClient
Imports Core.Libraries
Imports Core.Bals.Translations

''' <summary>
''' Holds one tab record in memory. The ID constructor loads its row through Tabs.GetTab and
''' copies each column into private fields. The other constructor keeps the defaults, so the
''' object can be filled through its setters and passed to Tabs.InsertTab or Tabs.UpdateTab. The
''' GUID, audit fields and double-underscore related names are read-only and change only when a
''' row is loaded. GetTranslatedLabel adds a per-object cache of the label in one language,
''' found through Translations.
''' </summary>
Public Class Tab
    Inherits BaseBal

#Region "Variable Declarations"
    Private _connection As New SqlClient.SqlConnection
    ''' <summary>
    ''' The connection string and acting user are kept so the Tabs and Translations helpers
    ''' created later reach the same database as the same user.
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
    ''' Dates start as the construction time in UTC and keep that value when a loaded row holds
    ''' NULL.
    ''' </summary>
    Private _createdDate As Date = Date.UtcNow
    Private _lastModifiedDate As Date = Date.UtcNow
    Private _isActive As Boolean = False
    Private _isDeleted As Boolean = False
    Private _label As String = ""
    Private _objectID As Integer = 0
    Private _target As String = ""
    Private _url As String = ""

    'Related Table Fields
    Private _object__Name As String = ""
    Private _object__Label As String = ""
    Private _object__PluralLabel As String = ""
    Private _owner__Name As String = ""
    Private _createdBy__Name As String = ""
    Private _lastModifiedBy__Name As String = ""

    ''' <summary>
    ''' Cache for GetTranslatedLabel; a blank value means the label has not been resolved yet.
    ''' </summary>
    Private _translatedLabel As String = ""

#End Region

#Region "Constructor"
    ''' <summary>
    ''' Creates an unsaved tab with ID 0, to be filled through its setters and then inserted.
    ''' </summary>
    Public Sub New(ByVal connectionString As String, ByVal currentuserID As Integer)
        _connection = New SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID
    End Sub

    ''' <summary>
    ''' Loads the tab at once; if no row matches, ID ends up 0, which callers can test.
    ''' </summary>
    Public Sub New(ByVal ID As Integer, ByVal connectionString As String, ByVal currentuserID As Integer)
        _connection = New SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID
        _ID = ID
        Me.OnLoad()
    End Sub

    ''' <summary>
    ''' Text columns go through ToString and Trim, so NULL becomes an empty string. Numeric
    ''' columns are copied only when IsNumeric holds, which is false for DBNull, so NULL leaves
    ''' 0. Dates and flags are copied only when not DBNull.
    ''' </summary>
    Private Sub OnLoad()
        Dim row As DataRow = Nothing
        Dim dal As New Tabs(_connectionString, _currentuserID)
        row = dal.GetTab(_ID)
        If (Not row Is Nothing) Then
            _guID = Trim(row("guID").ToString())
            _name = Trim(row("name").ToString())
            _description = Trim(row("description").ToString())
            If (IsNumeric(row("ownerID"))) Then _ownerID = row("ownerID")
            If (IsNumeric(row("createdByID"))) Then _createdByID = row("createdByID")
            If (IsNumeric(row("lastModifiedByID"))) Then _lastModifiedByID = row("lastModifiedByID")
            If (Not IsDBNull(row("createdDate"))) Then _createdDate = row("createdDate")
            If (Not IsDBNull(row("lastModifiedDate"))) Then _lastModifiedDate = row("lastModifiedDate")
            If (Not IsDBNull(row("isActive"))) Then _isActive = row("isActive")
            If (Not IsDBNull(row("isDeleted"))) Then _isDeleted = row("isDeleted")
            _label = Trim(row("label").ToString())
            If (IsNumeric(row("objectID"))) Then _objectID = row("objectID")
            _target = Trim(row("target").ToString())
            _url = Trim(row("url").ToString())
            ' Every column named here must exist in the row GetTab returns, since the DataRow
            ' indexer throws on an unknown column name.
            _object__Name = Trim(row("object__Name").ToString())
            _object__Label = Trim(row("object__Label").ToString())
            _object__PluralLabel = Trim(row("object__PluralLabel").ToString())
            _owner__Name = Trim(row("owner__Name").ToString())
            _createdBy__Name = Trim(row("createdBy__Name").ToString())
            _lastModifiedBy__Name = Trim(row("lastModifiedBy__Name").ToString())
        Else
            ' Resetting to 0 marks the tab as not found; every other field keeps its default.
            _ID = 0
        End If
    End Sub
#End Region


    ''' <summary>
    ''' Falls back to the stored label when the lookup has no entry for this ID. The first
    ''' non-blank result is cached, so later calls return it whatever language they pass.
    ''' Example: label "Inbox", first call with language 2 finds no entry and caches "Inbox"; a
    ''' later call with language 3 returns "Inbox" without a query. If the label is blank and no
    ''' translation exists, the lookup repeats on every call.
    ''' </summary>
    Public Function GetTranslatedLabel(ByVal translateToLanguageID As Integer) As String
        If (Len(Trim(_translatedLabel)) = 0) Then
            _translatedLabel = _label

            ' The lookup takes a list so that many records can be translated in one call; here
            ' it holds only this tab's ID.
            Dim objectIDs As New List(Of Integer)
            objectIDs.Add(_ID)

            Dim translationsBal As New Translations(_connectionString, _currentuserID)
            Dim objectTranslationDictionary As Dictionary(Of Integer, TranslationLabel) = translationsBal.GetTranslationDictionaryByObjectName(translateToLanguageID, "Tab", objectIDs)

            If (objectTranslationDictionary.ContainsKey(_ID)) Then
                _translatedLabel = objectTranslationDictionary(_ID).Label
            End If

        End If
        Return _translatedLabel
    End Function

#Region "Public Properties"
    Public ReadOnly Property ID() As Integer
        Get
            Return _ID
        End Get
    End Property

    ''' <summary>
    ''' Filled only from a loaded row; to find an ID from a GUID, use Tabs.GetIdByGuID.
    ''' </summary>
    Public ReadOnly Property GuID() As String
        Get
            GuID = _guID
        End Get
    End Property

    Public Property Name() As String
        Get
            Name = _name
        End Get
        Set(ByVal Value As String)
            _name = Value
        End Set
    End Property

    Public Property Description() As String
        Get
            Description = _description
        End Get
        Set(ByVal Value As String)
            _description = Value
        End Set
    End Property

    ''' <summary>
    ''' Tabs.InsertTab ignores this value and always records the acting user as owner;
    ''' Tabs.UpdateTab sends it only when greater than 0.
    ''' </summary>
    Public Property OwnerID() As Integer
        Get
            OwnerID = _ownerID
        End Get
        Set(ByVal Value As Integer)
            _ownerID = Value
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

    ''' <summary>
    ''' Tabs.UpdateTab writes this flag as 1 or 0; Tabs.InsertTab does not send it.
    ''' </summary>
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

    Public Property Label() As String
        Get
            Label = _label
        End Get
        Set(ByVal Value As String)
            _label = Value
        End Set
    End Property

    ''' <summary>
    ''' Both Tabs.InsertTab and Tabs.UpdateTab store a value of 0 or less as NULL.
    ''' </summary>
    Public Property ObjectID() As Integer
        Get
            ObjectID = _objectID
        End Get
        Set(ByVal Value As Integer)
            _objectID = Value
        End Set
    End Property

    Public Property Target() As String
        Get
            Target = _target
        End Get
        Set(ByVal Value As String)
            _target = Value
        End Set
    End Property

    Public Property URL() As String
        Get
            URL = _url
        End Get
        Set(ByVal Value As String)
            _url = Value
        End Set
    End Property

    ''' <summary>
    ''' These names come only from a loaded row and stay empty for a tab built with the first
    ''' constructor.
    ''' </summary>
    Public ReadOnly Property Object__Name() As String
        Get
            Object__Name = _object__Name
        End Get
    End Property

    Public ReadOnly Property Object__Label() As String
        Get
            Object__Label = _object__Label
        End Get
    End Property

    Public ReadOnly Property Object__PluralLabel() As String
        Get
            Object__PluralLabel = _object__PluralLabel
        End Get
    End Property

    Public ReadOnly Property Owner__Name() As String
        Get
            Owner__Name = _owner__Name
        End Get
    End Property

    Public ReadOnly Property CreatedBy__Name() As String
        Get
            CreatedBy__Name = _createdBy__Name
        End Get
    End Property

    Public ReadOnly Property LastModifiedBy__Name() As String
        Get
            LastModifiedBy__Name = _lastModifiedBy__Name
        End Get
    End Property


#End Region

End Class
