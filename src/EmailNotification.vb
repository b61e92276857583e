Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Web
Imports System.Data.OleDb
Imports Core.Libraries

''' <summary>
''' Holds one email notification setting, filled from a single row when built with an ID. The
''' fields named with "__" carry display names of the linked object, template, owner and users,
''' and have no setters.
''' </summary>
Public Class EmailNotification
	Inherits BaseBal
	
	Private _connection As New SqlConnection
	Private _connectionString As String = ""
	Private _currentuserID As Integer = 0
	
	''' <summary>
	''' Set only by the constructor, or reset to 0 by OnLoad.
	''' </summary>
	Private _ID As Integer = 0
	
	Private _guID As String = ""
	
	Private _name As String = ""
	
	Private _description As String = ""
	
	Private _ownerID As Integer = 0
	
	Private _createdByID As Integer = 0
	
	Private _lastModifiedByID As Integer = 0
	
	''' <summary>
	''' Defaults to the UTC time the instance was built and keeps that value when the row's
	''' column is NULL; the same holds for _lastModifiedDate.
	''' </summary>
	Private _createdDate As System.DateTime = System.DateTime.UtcNow
	
	Private _lastModifiedDate As System.DateTime = System.DateTime.UtcNow
	
	Private _isActive As Boolean = False
	
	Private _isDeleted As Boolean = False
	
	Private _isSystem As Boolean = False
	
	Private _label As String = ""
	
	Private _objectID As Integer = 0
	
	Private _emailTemplateID As Integer = 0
	
	Private _sendEmailFromAddress As String = ""
	
	Private _object__GuID As String = ""
	
	Private _object__Name As String = ""
	
	Private _object__Label As String = ""
	
	Private _object__PluralLabel As String = ""
	
	Private _emailTemplate__Name As String = ""
	
	Private _owner__Name As String = ""
	
	Private _createdBy__Name As String = ""
	
	Private _lastModifiedBy__Name As String = ""
	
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
	
	Public ReadOnly Property CreatedDate As System.DateTime
		Get
			Return _createdDate
		End Get
	End Property
	
	Public ReadOnly Property LastModifiedDate As System.DateTime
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
	
	Public Property IsSystem As Boolean
		Get
			Return _isSystem
		End Get
		Set(value As Boolean)
			_isSystem = value
		End Set
	End Property
	
	Public Property Label As String
		Get
			Return _label
		End Get
		Set(value As String)
			_label = value
		End Set
	End Property
	
	Public Property ObjectID As Integer
		Get
			Return _objectID
		End Get
		Set(value As Integer)
			_objectID = value
		End Set
	End Property
	
	Public Property EmailTemplateID As Integer
		Get
			Return _emailTemplateID
		End Get
		Set(value As Integer)
			_emailTemplateID = value
		End Set
	End Property
	
	Public Property SendEmailFromAddress As String
		Get
			Return _sendEmailFromAddress
		End Get
		Set(value As String)
			_sendEmailFromAddress = value
		End Set
	End Property
	
	Public ReadOnly Property Object__GuID As String
		Get
			Return _object__GuID
		End Get
	End Property
	
	Public ReadOnly Property Object__Name As String
		Get
			Return _object__Name
		End Get
	End Property
	
	Public ReadOnly Property Object__Label As String
		Get
			Return _object__Label
		End Get
	End Property
	
	Public ReadOnly Property Object__PluralLabel As String
		Get
			Return _object__PluralLabel
		End Get
	End Property
	
	Public ReadOnly Property EmailTemplate__Name As String
		Get
			Return _emailTemplate__Name
		End Get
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
	
	''' <summary>
	''' Leaves every field at its default; no database read happens.
	''' </summary>
	Sub New(connectionString As String, currentuserID As Integer)
			_connection = New SqlConnection(connectionString)
			_connectionString = connectionString
			_currentuserID = currentuserID
	End Sub
	
	''' <summary>
	''' Loads at once through OnLoad; if no row has this ID, ID ends up 0, which is how callers
	''' can tell the lookup failed.
	''' </summary>
	Sub New(ID As Integer, connectionString As String, currentuserID As Integer)
			_connection = New SqlConnection(connectionString)
			_connectionString = connectionString
			_currentuserID = currentuserID
			_ID = ID
			OnLoad()
	End Sub
	
	''' <summary>
	''' Reads the row through EmailNotifications.GetEmailNotification and copies each column,
	''' keeping a field's default whenever its column is NULL.
	''' </summary>
	Private Sub OnLoad()
		Dim emailnotifications As New EmailNotifications(_connectionString, _currentuserID)
		Dim dr As DataRow = emailnotifications.GetEmailNotification(_ID)
		If Not dr Is Nothing Then
			' Text goes through ToString and Trim, so a NULL column becomes an empty string
			' and padding is removed.
			_guID = Trim(dr("guID").ToString)
			_name = Trim(dr("name").ToString)
			_description = Trim(dr("description").ToString)
			' IsNumeric is False for DBNull, so a NULL id leaves the field at 0.
			If IsNumeric(dr("ownerID")) Then _ownerID = dr("ownerID")
			If IsNumeric(dr("createdByID")) Then _createdByID = dr("createdByID")
			If IsNumeric(dr("lastModifiedByID")) Then _lastModifiedByID = dr("lastModifiedByID")
			' Dates and flags are copied only when not NULL, so a NULL isActive leaves the
			' instance inactive.
			If Not IsDBNull(dr("createdDate")) Then _createdDate = dr("createdDate")
			If Not IsDBNull(dr("lastModifiedDate")) Then _lastModifiedDate = dr("lastModifiedDate")
			If Not IsDBNull(dr("isActive")) Then _isActive = dr("isActive")
			If Not IsDBNull(dr("isDeleted")) Then _isDeleted = dr("isDeleted")
			If Not IsDBNull(dr("isSystem")) Then _isSystem = dr("isSystem")
			_label = Trim(dr("label").ToString)
			If IsNumeric(dr("objectID")) Then _objectID = dr("objectID")
			If IsNumeric(dr("emailTemplateID")) Then _emailTemplateID = dr("emailTemplateID")
			_sendEmailFromAddress = Trim(dr("sendEmailFromAddress").ToString)
			' Display values from the joined records; they can only be set here.
			_object__GuID = Trim(dr("object__GuID").ToString)
			_object__Name = Trim(dr("object__Name").ToString)
			_object__Label = Trim(dr("object__Label").ToString)
			_object__PluralLabel = Trim(dr("object__PluralLabel").ToString)
			_emailTemplate__Name = Trim(dr("emailTemplate__Name").ToString)
			_owner__Name = Trim(dr("owner__Name").ToString)
			_createdBy__Name = Trim(dr("createdBy__Name").ToString)
			_lastModifiedBy__Name = Trim(dr("lastModifiedBy__Name").ToString)
			
		Else
			' Clears the ID given to the constructor so a missing row reads as ID 0.
			_ID = 0
		End If
	End Sub
	
	
End Class
