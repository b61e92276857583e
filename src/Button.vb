Imports Core.Bals.Buttons
''' <summary>
''' Holds one button record in memory: an empty instance is filled through the writable properties
''' and handed to Buttons for insert or update, while the ID constructor reads the row through
''' Buttons.GetButton and copies its columns into fields via LoadDataRow. Audit fields, the owner,
''' creator and modifier names, and the related object's guID, name and labels are read-only and
''' change only when a row is loaded. GetTranslatedLabel looks up the label in a chosen language
''' through Translations and caches the answer in the instance.
''' </summary>
Public Class Button
    Inherits Libraries.BaseBal

   
    Private _connection As New SqlClient.SqlConnection
    Private _connectionString As String = ""

    ''' <summary>
    ''' Passed on to every helper business object this class creates, so lookups and translations
    ''' run as the same user.
    ''' </summary>
    Private _currentuserID As Integer = 0


    Private _ID As Integer = 0
    Private _guID As String = ""
    Private _name As String = ""
    Private _description As String = ""
    Private _ownerID As Integer = 0
    Private _createdByID As Integer = 0
    Private _lastModifiedByID As Integer = 0
    ''' <summary>
    ''' Both dates start at construction time and keep that value whenever the loaded row holds NULL
    ''' for them.
    ''' </summary>
    Private _createdDate As Date = Date.UtcNow
    Private _lastModifiedDate As Date = Date.UtcNow
    Private _isActive As Boolean = False
    Private _isDeleted As Boolean = False
    Private _label As String = ""
    Private _objectID As Integer = 0
    ''' <summary>
    ''' Unknown (0) is the unset value, and Buttons writes NULL to the type column for it.
    ''' </summary>
    Private _type As Buttons.Types = Buttons.Types.Unknown
    Private _url As String = ""
    Private _javascript As String = ""

    Private _object__GuID As String = ""
    Private _object__Name As String = ""
    Private _object__Label As String = ""
    Private _object__PluralLabel As String = ""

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

    Public Property Description() As String
        Get
            Return _description
        End Get
        Set(value As String)
            _description = value
        End Set
    End Property

	''' <summary>
	''' InsertButton ignores this value and stores the current user as owner; UpdateButton reads it.
	''' </summary>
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

    Public Property Label() As String
        Get
            Return _label
        End Get
        Set(ByVal value As String)
            _label = value
        End Set
	End Property

     ''' <summary>
     ''' Buttons stores zero or a negative value as NULL on both insert and update.
     ''' </summary>
     Public Property ObjectID() As Integer
        Get
            Return _objectID
        End Get
        Set(ByVal value As Integer )
            _objectID = value
        End Set
    End Property

	Public Property Type() As Buttons.Types
		Get
			Return _type
		End Get
		Set(ByVal value As Buttons.Types)
			_type = value
		End Set
	End Property
	
	Public Property URL() As String
		Get
			Return _url
		End Get
		Set(ByVal value As String)
			_url = value
		End Set
	End Property

    Public Property Javascript() As String
        Get
            Return _javascript
        End Get
        Set(ByVal value As String)
            _javascript = value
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
		' Builds an empty instance for a new record, and no database work happens until it is
		' passed to Buttons.
		_connection = New SqlClient.SqlConnection(connectionString)
        _connectionString = connectionString

        _currentuserID = currentuserID		
    End Sub

    
	Public Sub New(ByVal ID As Integer, ByVal connectionString As String, ByVal currentuserID As Integer)
		_connection = New SqlClient.SqlConnection(connectionString)

        _connectionString = connectionString

        _currentuserID = currentuserID

		' Set before OnLoad because OnLoad queries by this field; a miss resets it to 0, so
		' callers test ID > 0 to learn whether the record exists.
		_ID = ID
		OnLoad()
	End Sub
	
    '------------------------------------------------
    'OnLoad
    '------------------------------------------------
    Private Sub OnLoad()
        ' A fresh Buttons object with the same connection string and user runs the query, and
        ' GetButton returns Nothing when no row matches.
        Dim tbl As New Buttons(_connectionString, _currentuserID)
        Dim dr As DataRow = tbl.GetButton(_ID)
        If dr IsNot Nothing Then
            LoadDataRow(dr)                
        Else
            _ID = 0
        End If
    End Sub

    'Load from a data row    
	''' <summary>
    ''' Load DataRow
    ''' </summary>
    ''' <param name="dr"></param>
    ''' <remarks></remarks>
    Public Sub LoadDataRow(ByVal dr As DataRow)		
        ' The row must contain every column named below, including the joined object and user
        ' names, or the DataRow indexer throws; OnLoad passes the row returned by
        ' Buttons.GetButton.
        Dim isDataValid As Boolean
		' IsNumeric is False for DBNull, so a null or non-numeric id leaves _ID unchanged instead
		' of failing the conversion; the same guard protects the other integer columns.
		isDataValid = IsNumeric(dr("id"))
		If isDataValid = True Then
			_ID = dr("id")   
		End If 
       
        ' DBNull.ToString yields an empty string, so null text columns load as "" and surrounding
        ' spaces are trimmed.
        _guID = Trim(dr("guID").ToString)		
        _name = Trim(dr("name").ToString)		
        _description = Trim(dr("description").ToString)		
		
		isDataValid = IsNumeric(dr("ownerID"))
		If isDataValid = True Then
			_ownerID = dr("ownerID")   
		End If 
        
        
		isDataValid = IsNumeric(dr("createdByID"))
		If isDataValid = True Then
			_createdByID = dr("createdByID")   
		End If 
        
        
		isDataValid = IsNumeric(dr("lastModifiedByID"))
		If isDataValid = True Then
			_lastModifiedByID = dr("lastModifiedByID")   
		End If    
                
        
        ' From here the flag means "is null": a date or boolean is copied only when the column is
        ' not DBNull, otherwise the field default stays.
        isDataValid = IsDBNull(dr("createdDate"))
		If isDataValid = False Then
			_createdDate = dr("createdDate")   
		End If
		        
		isDataValid = IsDBNull(dr("lastModifiedDate"))
		If isDataValid = False Then
			_lastModifiedDate = dr("lastModifiedDate")
		End If
		
		isDataValid = IsDBNull(dr("isActive"))
		If isDataValid = False Then
			_isActive = dr("isActive")
		End If
		
        
		isDataValid = IsDBNull(dr("isDeleted"))
		If isDataValid = False Then
			_isDeleted = dr("isDeleted")
		End If
		
        _label = Trim(dr("label").ToString)		
		
		isDataValid = IsNumeric(dr("objectID"))
		If isDataValid = True Then
			_objectID = dr("objectID")   
		End If 
        
		
		isDataValid = IsNumeric(dr("type"))
		If isDataValid = True Then
			' The numeric column is converted to the enum as it stands, so 1 gives
			' DetailViewButton and 2 gives ListViewButton, while a null column keeps Unknown.
			_type = dr("type")
		End If
		
        _url = Trim(dr("url").ToString)
		
        _javascript = Trim(dr("javascript").ToString)

        _object__GuID = Trim(dr("object__GuID").ToString)
        _object__Name = Trim(dr("object__Name").ToString)
        _object__Label = Trim(dr("object__Label").ToString)
        _object__PluralLabel = Trim(dr("object__PluralLabel").ToString)

		_owner__Name= Trim(dr("owner__Name").ToString)		

		_createdBy__Name= Trim(dr("createdBy__Name").ToString)		

		_lastModifiedBy__Name= Trim(dr("lastModifiedBy__Name").ToString)		
		
	End Sub
    'GetTranslatedLabel
    Public Function GetTranslatedLabel(ByVal translateToLanguageID As Integer) As String
        ' The translation is fetched once per language: after a non-blank result is cached, later
        ' calls for the same language ID return it.
        If Len(Trim(_translatedLabel)) = 0 OrElse _translatedLanguageID <> translateToLanguageID Then
            _translatedLanguageID = translateToLanguageID
            ' The untranslated label is the fallback, so with no translation row for this ID the
            ' method returns the plain label.
            _translatedLabel = _label


            Dim objectIDs = New List(Of Integer)
            ' The lookup takes a list of IDs and answers with a dictionary keyed by record, so a
            ' one-item list is built and the answer is read back by _ID.
            objectIDs.Add(_ID)

            Dim translationData As Dictionary(Of Integer, Translations.TranslationLabel)
            Dim bal As New Translations(_connectionString, _currentuserID)

            'retrieve the translation data for the label
            translationData = bal.GetTranslationDictionaryByObjectName(translateToLanguageID, "Button", objectIDs)
            ' For example, label "Save" on _ID 12 with a dictionary entry under key 12 returns
            ' that entry's Label. A blank label with no translation stays blank, and the lookup
            ' repeats on the next call.
            If translationData.ContainsKey(_ID) Then
                _translatedLabel = translationData(_ID).Label
            End If
        End If
        Return _translatedLabel
    End Function
	
End Class
