Imports Core.Common.Utilities
Imports System.Data.SqlClient
Imports Core.Data

''' <summary>
''' A FieldValue built with an id loads one stored row through FieldValues.GetFieldValue and
''' exposes it as properties. The double-underscore properties carry the field, object and user
''' names read from that same row, and they are read-only.
''' </summary>
Public Class FieldValue
	Inherits Libraries.BaseBal

	'Private Variables
	Private _connection As New SqlConnection
	Private _connectionString As String = ""
	Private _currentuserID As Integer = 0

   ''' <summary>
   ''' Stays 0 for an instance built without an id, and is reset to 0 when loading finds no row, so
   ''' 0 is the not-found signal.
   ''' </summary>
   Private _ID As Integer = 0
   Public ReadOnly Property ID() As Integer
     Get
       Return _ID
     End Get
   End Property
   ''' <summary>
   ''' Like ID, GuID has no setter; it is filled only from a loaded row and otherwise stays empty.
   ''' </summary>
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
   ''' Both dates start at the moment the instance is created and keep that value unless the loaded
   ''' row has a non-null date.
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
   ''' <summary>
   ''' IsActive and IsDeleted default to False and keep that value when the row holds NULL.
   ''' </summary>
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
   Private _objectID As Integer = 0
   Public Property ObjectID() As Integer
     Get
       Return _objectID
     End Get
     Set(ByVal value As Integer)
       _objectID = value
     End Set
   End Property
   Private _fieldID As Integer = 0
   Public Property FieldID() As Integer
     Get
       Return _fieldID
     End Get
     Set(ByVal value As Integer)
       _fieldID = value
     End Set
   End Property
   ''' <summary>
   ''' Filled only by OnLoad from the loaded row; the read-only properties give callers no way to
   ''' change them.
   ''' </summary>
   Private _field__Name As String = ""
   Public ReadOnly Property Field__Name() As String
     Get
       Return _field__Name
     End Get
   End Property
   Private _field__Label As String = ""
   Public ReadOnly Property Field__Label() As String
     Get
       Return _field__Label
     End Get
   End Property
   Private _field__isRequired As Boolean = False
   Public ReadOnly Property Field__IsRequired() As Boolean
     Get
       Return _field__isRequired
     End Get
   End Property
   Private _field__objectID As Integer = 0
   Public ReadOnly Property Field__ObjectID() As Integer
     Get
       Return _field__objectID
     End Get
   End Property
   Private _field__object__Name As String = ""
   Public ReadOnly Property Field__Object__Name() As String
     Get
       Return _field__object__Name
     End Get
   End Property
   Private _field__object__Label As String = ""
   Public ReadOnly Property Field__Object__Label() As String
     Get
       Return _field__object__Label
     End Get
   End Property
   Private _field__object__PluralLabel As String = ""
   Public ReadOnly Property Field__Object__PluralLabel() As String
     Get
       Return _field__object__PluralLabel
     End Get
   End Property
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

   'Constructor
   Public Sub New(ByVal connectionString As String, ByVal currentuserID As Integer)
		' This constructor loads nothing: every property keeps its default until the caller
		' sets it.
		_connection = New SqlConnection(connectionString)
		_connectionString = connectionString
		_currentuserID = currentuserID
   End Sub
   ''' <summary>
   ''' Loading happens inside the constructor, so building with an id costs one database read, and
   ''' the instance is complete when New returns.
   ''' </summary>
   Public Sub New(ByVal ID As Integer, ByVal connectionString As String, ByVal currentuserID As Integer)
		_connection = New SqlConnection(connectionString)
		_connectionString = connectionString
		_currentuserID = currentuserID
		_ID = ID
		' OnLoad needs the connection string and user id set first, because it passes both to
		' the FieldValues helper.
		OnLoad()
	End Sub

	''' <summary>
	''' This sub loads the FieldValue object
	''' </summary>
	Private Sub OnLoad()
		Dim fieldvalues As New Bals.FieldValues(_connectionString, _currentuserID)
		' GetFieldValue returns a row or Nothing. A row carries the record's own columns plus
		' the field__, owner__ and other name columns read below.
		Dim data As DataRow = fieldvalues.GetFieldValue(_ID)
		If Not data Is Nothing Then
			' ToString turns a NULL column into an empty string, so text properties become
			' empty rather than Nothing, and Trim removes leading and trailing spaces.
			_guID = Trim(data("guID").ToString)
			_name = Trim(data("name").ToString)
			_description = Trim(data("description").ToString)
			' IsNumeric is False for DBNull, so a NULL id leaves the default 0 in place; a
			' numeric value is converted to Integer on assignment.
			If IsNumeric(data("ownerID")) Then
				_ownerID = data("ownerID")
			End If
			If IsNumeric(data("createdByID")) Then
				_createdByID = data("createdByID")
			End If
			If IsNumeric(data("lastModifiedByID")) Then
				_lastModifiedByID = data("lastModifiedByID")
			End If
			' Dates and flags are checked with IsDBNull instead, since IsNumeric does not fit
			' them; a NULL keeps the default set on the field.
			If Not IsDBNull(data("createdDate")) Then
				_createdDate = data("createdDate")
			End If
			If Not IsDBNull(data("lastModifiedDate")) Then
				_lastModifiedDate = data("lastModifiedDate")
			End If
			If Not IsDBNull(data("isActive")) Then
				_isActive = data("isActive")
			End If
			If Not IsDBNull(data("isDeleted")) Then
				_isDeleted = data("isDeleted")
			End If
			_label = Trim(data("label").ToString)
			' The same numeric guard covers order, objectID and fieldID, so, for example, a
			' NULL fieldID yields a FieldID of 0.
			If IsNumeric(data("order")) Then
				_order = data("order")
			End If
			If IsNumeric(data("objectID")) Then
				_objectID = data("objectID")
			End If
			If IsNumeric(data("fieldID")) Then
				_fieldID = data("fieldID")
			End If
			_field__Name = Trim(data("field__Name").ToString)
			_field__Label = Trim(data("field__Label").ToString)
			If Not IsDBNull(data("field__isRequired")) Then
				_field__isRequired = data("field__isRequired")
			End If
			If IsNumeric(data("field__objectID")) Then
				_field__objectID = data("field__objectID")
			End If
			_field__object__Name = Trim(data("field__object__Name").ToString)
			_field__object__Label = Trim(data("field__object__Label").ToString)
			_field__object__PluralLabel = Trim(data("field__object__PluralLabel").ToString)
			_owner__Name = Trim(data("owner__Name").ToString)
			_createdBy__Name = Trim(data("createdBy__Name").ToString)
			_lastModifiedBy__Name = Trim(data("lastModifiedBy__Name").ToString)
     Else
       ' With no row, every other field keeps its default, so callers should test ID for 0 before
       ' trusting the rest.
       _ID = 0
		End If
	End Sub

End Class
