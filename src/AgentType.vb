Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports Core.Libraries

''' <summary>
''' Represents one agent type record: it is loaded by identifier through AgentTypes.GetAgentType,
''' copied into private fields and exposed as properties. Only the constructor that takes an ID
''' loads data; the other one stores the connection string and user ID and leaves every field at its
''' default. The connection string and current user ID are kept so that OnLoad and
''' GetTranslatedLabel can each create their own AgentTypes or Translations helper. The translated
''' label is looked up on first request and then cached in the instance.
''' </summary>
Public Class AgentType
    Inherits BaseBal

#Region "Members"

    ' local variables
    Private _connection As New SqlConnection
    Private _connectionString As String = ""
    ''' <summary>
    ''' Passed with the connection string to every helper this class creates, so each lookup runs
    ''' for the same user.
    ''' </summary>
    Private _currentuserID As Integer = 0
    ' Columns to table [agentTypes]
    Private _ID As Integer = 0
    Private _guID As String = ""
    Private _name As String = ""
    Private _label As String = ""
    Private _description As String = ""
    Private _ownerID As Integer = 0
    Private _createdByID As Integer = 0
    Private _lastModifiedByID As Integer = 0
    ''' <summary>
    ''' Set when the instance is constructed. It survives a load only when the database column is
    ''' null, so a null date reads as the construction time in UTC.
    ''' </summary>
    Private _createdDate As DateTime = DateTime.UtcNow
    Private _lastModifiedDate As DateTime = DateTime.UtcNow
    Private _isActive As Boolean = False
    Private _isDeleted As Boolean = False
    ' Aliases
    Private _owner__Name As String = ""
    Private _createdBy__Name As String = ""
    Private _lastModifiedBy__Name As String = ""

#End Region

#Region "Properties"

    ''' <summary>
    ''' Becomes 0 after a load that finds no row, so callers can test for ID = 0 to detect a missing
    ''' agent type.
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

    Public Property Name() As String
        Set(ByVal value As String)
            _name = value
        End Set
        Get
            Return _name
        End Get
    End Property

    Public Property Label() As String
        Set(ByVal value As String)
            _label = value
        End Set
        Get
            Return _label
        End Get
    End Property

    Public Property Description() As String
        Set(ByVal value As String)
            _description = value
        End Set
        Get
            Return _description
        End Get
    End Property

    Public Property OwnerID() As Integer
        Set(ByVal value As Integer)
            _ownerID = value
        End Set
        Get
            Return _ownerID
        End Get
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
        Set(ByVal value As Boolean)
            _isActive = value
        End Set
        Get
            Return _isActive
        End Get
    End Property

    Public ReadOnly Property IsDeleted() As Boolean
        Get
            Return _isDeleted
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

#Region "Constructors"

    ''' <summary>
    ''' Initializes a new instance of the <see cref="AgentType"></see> class.
    ''' </summary>
    Public Sub New(ByVal connectionString As String, ByVal currentuserID As Integer)
        _connection = New SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID
    End Sub 'New

    ''' <summary>
    ''' Initializes a new instance of the <see cref="AgentType"></see> class.
    ''' </summary>
    ''' <param name="ID">An Integer that represents the ID of an agent type to load.</param>
    Public Sub New(ByVal ID As Integer, ByVal connectionString As String, ByVal currentuserID As Integer)
        _connection = New SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID

        ' Must be assigned before OnLoad runs, because OnLoad reads _ID to choose the row.
        _ID = ID
        OnLoad()
    End Sub 'New

#End Region

#Region "Methods"

    ''' <summary>
    ''' Fills the fields from the single row returned for _ID. When no row comes back, only _ID is
    ''' reset, and all other fields keep their defaults.
    ''' </summary>
    Private Sub OnLoad()
        Dim AgentTypes As New AgentTypes(_connectionString, _currentuserID)
        Dim row As DataRow = AgentTypes.GetAgentType(_ID)

        If row IsNot Nothing Then
            ' ToString turns a DBNull into an empty string, so null text columns end up as ""
            ' instead of raising an error.
            _guID = Trim(row("guID").ToString())
            _name = Trim(row("name").ToString())
            _label = Trim(row("label").ToString())
            _description = Trim(row("description").ToString())
            ' IsNumeric returns False for DBNull, so a null ownerID leaves _ownerID at 0 instead
            ' of failing on the cast.
            If IsNumeric(row("ownerID")) Then
                _ownerID = CType(row("ownerID"), Integer)
            End If
            If IsNumeric(row("createdByID")) Then
                _createdByID = CType(row("createdByID"), Integer)
            End If
            If IsNumeric(row("lastModifiedByID")) Then
                _lastModifiedByID = CType(row("lastModifiedByID"), Integer)
            End If
            ' Date and flag columns are cast only when they are not null; otherwise the field
            ' defaults (UtcNow and False) stand.
            If (IsDBNull(row("createdDate")) = False) Then
                _createdDate = CType(row("createdDate"), DateTime)
            End If
            If (IsDBNull(row("lastModifiedDate")) = False) Then
                _lastModifiedDate = CType(row("lastModifiedDate"), DateTime)
            End If
            If (IsDBNull(row("isActive")) = False) Then
                _isActive = CType(row("isActive"), Boolean)
            End If
            If (IsDBNull(row("isDeleted")) = False) Then
                _isDeleted = CType(row("isDeleted"), Boolean)
            End If
            ' These alias columns must exist in the returned row, because reading a DataRow by a
            ' column name it does not contain throws an exception.
            _owner__Name = Trim(row("owner__Name").ToString())
            _createdBy__Name = Trim(row("createdBy__Name").ToString())
            _lastModifiedBy__Name = Trim(row("lastModifiedBy__Name").ToString())
        Else
            _ID = 0
        End If
    End Sub

    ''' <summary>
    ''' Holds the translated label for the life of the instance; a blank value means it has not been
    ''' computed yet.
    ''' </summary>
    Private _translatedLabel As String = ""
    Private _translatedLanguageID As Integer = 0
    ' different optimized way to use translation
    ' that is only apply for some specific BO like PropertySearchTypeBO
    ' Need to see what is the best way to apply translation 
    ' for each BO
    Public Function GetTranslatedLabel(ByVal translateToLanguageID As Integer) As String
        ' Once a non-blank value is stored, later calls for the same language return it. If both
        ' the label and its translation are blank, every call repeats the lookup.
        If Len(Trim(_translatedLabel)) = 0 OrElse _translatedLanguageID <> translateToLanguageID Then
            _translatedLanguageID = translateToLanguageID
            ' Seeds the result with the plain label, which is returned when no translation exists
            ' for this ID.
            _translatedLabel = _label
            Dim translationKeyList As New List(Of Integer)
            ' The lookup takes a list of keys, and only this agent type's _ID is added to it.
            translationKeyList.Add(_ID)
            Dim translations As New Translations(_connectionString, _currentuserID)
            Dim dictionary As Dictionary(Of Integer, Translations.TranslationLabel)
            ' Requests translations of the "AgentType" object for the given language. For example,
            ' with _ID 5 and language 2, this asks for the language-2 entry keyed by 5.
            dictionary = translations.GetTranslationDictionaryByObjectName(translateToLanguageID, "AgentType", translationKeyList)
            ' The check is needed because indexing a Dictionary with a missing key throws
            ' KeyNotFoundException.
            If (dictionary.ContainsKey(_ID)) Then
                _translatedLabel = dictionary(_ID).Label
            End If
        End If
        Return _translatedLabel
    End Function 'GetTranslatedLabel

#End Region

End Class
