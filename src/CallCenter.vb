Imports Core.Bals.CallCenters
''' <summary>
''' Holds one call center record. The ID constructor fetches the row through
''' CallCenters.GetCallCenter and OnLoad copies its columns into fields, while the other constructor
''' gives an empty instance. Audit fields, user names and deletion state are read-only and set only
''' by that load; name, label, description, owner, activity, currency code and code are writable.
''' GetTranslatedLabel returns the label in a requested language through Translations and caches the
''' first answer in the instance.
''' </summary>
Public Class CallCenter
    Inherits Libraries.BaseBal

   
    Private _connection As New SqlClient.SqlConnection
    Private _connectionString As String = ""

    ''' <summary>
    ''' Passed to the CallCenters and Translations helpers so they act as the same user.
    ''' </summary>
    Private _currentuserID As Integer = 0


    Private _ID As Integer = 0
    Private _guID As String = ""
    Private _name As String = ""
    Private _label As String = ""
    Private _description As String = ""
    Private _ownerID As Integer = 0
    Private _createdByID As Integer = 0
    Private _lastModifiedByID As Integer = 0
    ''' <summary>
    ''' Both dates start at construction time and keep that value when the loaded row holds NULL.
    ''' </summary>
    Private _createdDate As Date = Date.UtcNow
    Private _lastModifiedDate As Date = Date.UtcNow
    Private _isActive As Boolean = False
    Private _isDeleted As Boolean = False
    ''' <summary>
    ''' Loaded as trimmed text, with no format checked here.
    ''' </summary>
    Private _currencyIsoCode As String = ""
    Private _code As String = ""
    Private _corporateUserID As Integer = 0

    Private _owner__Name As String = ""
    Private _createdBy__Name As String = ""
    Private _lastModifiedBy__Name As String = ""


    '------------------------------------------------
    'Private Properties
    '------------------------------------------------
    Private _translatedLabel As String = ""
    Private _translatedLanguageID As Integer = 0

    '------------------------------------------------
    'Public Properties
    '------------------------------------------------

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
        Set(value As String)
            _name = value
        End Set
    End Property

    Public Property Label() As String
        Get
            Return _label
        End Get
        Set(value As String)
            _label = value
        End Set
    End Property

    Public Property Description() As String
        Get
            Return _description
        End Get
        Set(value As String)
            _description = value
        End Set
    End Property

	Public Property OwnerID() As Integer
		Get
			Return _ownerID
		End Get
		Set(ByVal value As Integer )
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

	Public Property CurrencyIsoCode() As String
		Get
			Return _currencyIsoCode
		End Get
		Set(ByVal value As String)
			_currencyIsoCode = value
		End Set
	End Property
	
	Public Property Code() As String
		Get
			Return _code
		End Get
		Set(ByVal value As String)
			_code = value
		End Set
	End Property
	

	''' <summary>
	''' Parent User record belongs to
	''' </summary>
	Public ReadOnly Property Owner__Name() As String
		Get
			Return _owner__Name
		End Get
		
	End Property

    ''' <summary>
    ''' User which created current record
    ''' </summary>
    Public ReadOnly Property CreatedBy__Name() As String
        Get
            Return _createdBy__Name
        End Get
    End Property

    ''' <summary>
    ''' User which made last edition for current record
    ''' </summary>
    Public ReadOnly Property LastModifiedBy__Name() As String
        Get
            Return _lastModifiedBy__Name
        End Get
    End Property

    '------------------------------------------------
    'Constructor
    '------------------------------------------------
    Public Sub New(ByVal connectionString As String, ByVal currentuserID As Integer)
		_connection = New SqlClient.SqlConnection(connectionString)
        _connectionString = connectionString

        _currentuserID = currentuserID		
    End Sub

    
	Public Sub New(ByVal ID As Integer, ByVal connectionString As String, ByVal currentuserID As Integer)
		_connection = New SqlClient.SqlConnection(connectionString)

        _connectionString = connectionString

        _currentuserID = currentuserID

		' Set before OnLoad, which queries by it; when no row is found it is reset to 0, the sign
		' callers use to detect a missing record.
		_ID = ID
		OnLoad()
	End Sub
	
    '------------------------------------------------
    'OnLoad
    '------------------------------------------------
    Private Sub OnLoad()
        ' Columns are copied directly in this method, so a new column needs both a field and a
        ' line here. Every column named below must exist in the row, or the DataRow indexer
        ' throws.
        Dim tbl As New CallCenters(_connectionString, _currentuserID)
        Dim dr As DataRow = tbl.GetCallCenter(_ID)
        If dr IsNot Nothing Then

            _guID = Trim(dr("guID").ToString)
            _name = Trim(dr("name").ToString)
            _label = Trim(dr("label").ToString)
            _description = Trim(dr("description").ToString)

            ' IsNumeric is False for DBNull, so a null owner, creator or modifier keeps the
            ' default 0 instead of failing the conversion.
            If IsNumeric(dr("ownerID")) Then
                _ownerID = dr("ownerID")
            End If


            If IsNumeric(dr("createdByID")) Then
                _createdByID = dr("createdByID")
            End If


            If IsNumeric(dr("lastModifiedByID")) Then
                _lastModifiedByID = dr("lastModifiedByID")
            End If


            ' Dates and flags are copied only when not DBNull; otherwise their defaults
            ' (construction time, False) remain.
            If IsDBNull(dr("createdDate")) = False Then
                _createdDate = dr("createdDate")
            End If

            If IsDBNull(dr("lastModifiedDate")) = False Then
                _lastModifiedDate = dr("lastModifiedDate")
            End If

            If IsDBNull(dr("isActive")) = False Then
                _isActive = dr("isActive")
            End If


            If IsDBNull(dr("isDeleted")) = False Then
                _isDeleted = dr("isDeleted")
            End If

            ' ToString on DBNull gives an empty string, so null text columns load as "" after
            ' trimming.
            _currencyIsoCode = Trim(dr("currencyIsoCode").ToString)

            _code = Trim(dr("code").ToString)

            _owner__Name = Trim(dr("owner__Name").ToString)

            _createdBy__Name = Trim(dr("createdBy__Name").ToString)

            _lastModifiedBy__Name = Trim(dr("lastModifiedBy__Name").ToString)

		Else
			_ID = 0
		End If
    End Sub
    'GetTranslatedLabel
    Public Function GetTranslatedLabel(ByVal translateToLanguageID As Integer) As String
        ' Once a non-blank value is cached, later calls for the same language ID return it.
        If Len(Trim(_translatedLabel)) = 0 OrElse _translatedLanguageID <> translateToLanguageID Then
            _translatedLanguageID = translateToLanguageID
            ' The untranslated label is the fallback when no translation exists for this record.
            _translatedLabel = _label


            ' The translation lookup works on a list of record IDs, so this record's ID is wrapped
            ' in a one-item list and the result is read back by the same key.
            Dim objectIDs = New List(Of Integer)
            objectIDs.Add(_ID)

            Dim translationData As Dictionary(Of Integer, Translations.TranslationLabel)
            Dim bal As New Translations(_connectionString, _currentuserID)

            'retrieve the translation data for the label
            translationData = bal.GetTranslationDictionaryByObjectName(translateToLanguageID, "CallCenter", objectIDs)
            ' For example, for _ID 4 with a dictionary entry under key 4, that entry's Label
            ' replaces the fallback. A missing key leaves the plain label in place.
            If translationData.ContainsKey(_ID) Then
                _translatedLabel = translationData(_ID).Label
            End If
        End If
        Return _translatedLabel
    End Function
	
End Class
