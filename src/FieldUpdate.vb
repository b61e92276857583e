Imports System.Data.SqlClient
Imports Core.Enums
Imports Core.Libraries

''' <summary>
''' Holds one stored field-value change row, filled in by loading it by ID through
''' FieldUpdates.GetFieldUpdate. The read-only members can be set only by that load. The
''' writable ones can be changed on the instance, but nothing in this class writes them back to
''' the database.
''' </summary>
Public Class FieldUpdate
    Inherits BaseBal

#Region "Private variables"
    Private _connection As New SqlConnection()
    Private _connectionString As String = ""
    ''' <summary>
    ''' The connection string and user ID are handed to the FieldUpdates helper that performs
    ''' the load.
    ''' </summary>
    Private _currentuserID As Integer = 0


#End Region 'Private variables

#Region "Public variables"
    ''' <summary>
    ''' Stays 0 when no row is found, so an ID of 0 after construction means the requested
    ''' record does not exist.
    ''' </summary>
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
    ''' Defaults to the moment the instance was created, in UTC, and is replaced only by a
    ''' non-null loaded date. A new or not-found instance therefore reports its construction
    ''' time.
    ''' </summary>
    Private _createdDate As DateTime = DateTime.UtcNow
    Public ReadOnly Property CreatedDate() As DateTime
        Get
            Return _createdDate
        End Get
    End Property


    ''' <summary>
    ''' Same rule as the created date: it keeps the construction time unless the row has a
    ''' non-null value.
    ''' </summary>
    Private _lastModifiedDate As DateTime = DateTime.UtcNow
    Public ReadOnly Property LastModifiedDate() As DateTime
        Get
            Return _lastModifiedDate
        End Get
    End Property


    ''' <summary>
    ''' Defaults to False and stays False when the loaded column is NULL.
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

    Private _isSystem As Boolean = False
    Public Property IsSystem() As Boolean
        Get
            Return _isSystem
        End Get
        Set(ByVal value As Boolean)
            _isSystem = value
        End Set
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
    ''' <summary>
    ''' Field that pertains to this record
    ''' </summary>
    Public Property FieldID() As Integer
        Get
            Return _fieldID
        End Get
        Set(ByVal value As Integer)
            _fieldID = value
        End Set
    End Property

    ''' <summary>
    ''' Stored as text whatever the field's type, and trimmed on load, so leading or trailing
    ''' spaces in the stored value are lost.
    ''' </summary>
    Private _value As String = ""
    ''' <summary>
    ''' The value inserted or updated for this Field
    ''' </summary>
    Public Property Value() As String
        Get
            Return _value
        End Get
        Set(ByVal value As String)
            _value = value
        End Set
    End Property

''' <summary>
''' These double-underscore members mirror the row's columns of the same names, holding names
''' and labels of the related record type, field and users. They are read-only and filled only
''' by OnLoad.
''' </summary>
Private _object__GuID As String = ""
Public ReadOnly Property Object__GuID() As String
  Get
      Return _object__GuID
  End Get
End Property

Private _object__Name As String = ""
Public ReadOnly Property Object__Name() As String
  Get
    Return _object__Name
  End Get
End Property

Private _object__Label As String = ""
Public ReadOnly Property Object__Label() As String
  Get
    Return _object__Label
  End Get
End Property

Private _object__PluralLabel As String = ""
Public ReadOnly Property Object__PluralLabel() As String
  Get
    Return _object__PluralLabel
  End Get
End Property

Private _field__Name As String = ""
Public ReadOnly Property Field__Name() As String
  Get
    Return _field__Name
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
#End Region 'Public variables

#Region "Constructors"
    ''' <summary>
    ''' Builds an empty instance with no database call, and every member keeps its default.
    ''' </summary>
    Sub New(ByVal connectionString As String, ByVal currentuserID As Integer)
        Me._connection = New SqlConnection(connectionString)
        Me._connectionString = connectionString
        Me._currentuserID = currentuserID
    End Sub
    ''' <summary>
    ''' Loading runs inside the constructor, so this overload queries the database at once and
    ''' any data error surfaces from New.
    ''' </summary>
    Sub New(ByVal ID As Integer, ByVal connectionString As String, ByVal currentuserID As Integer)
        Me._connection = New SqlConnection(connectionString)
        Me._connectionString = connectionString
        Me._currentuserID = currentuserID
        Me._ID = ID

        'Load data
        Me.OnLoad()
    End Sub

#End Region 'Constructors

#Region "OnLoad"
    ''' <summary>
    ''' Onload. Checks if there's an existing record with the same ID and loads it. Sub may be modified
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub OnLoad()
        Dim bal As New FieldUpdates(Me._connectionString, Me._currentuserID)

        'Check if ID exists then load its data
        Dim dr As DataRow = bal.GetFieldUpdate(Me._ID)
        ' A missing row resets ID to 0 and leaves every other member at its default.
        If dr Is Nothing = False Then
            ' Text columns go through ToString and then Trim, so NULL becomes an empty string
            ' and any padding is removed.
            Me._guID = Trim(dr("guID").ToString)
            Me._name = Trim(dr("name").ToString)
            Me._description = Trim(dr("description").ToString)
            ' IDs are copied only when the value is numeric, which also skips NULL, so a NULL
            ' keeps the default of 0.
            If IsNumeric(dr("ownerID")) = True Then Me._ownerID = dr("ownerID")
            If IsNumeric(dr("createdByID")) = True Then Me._createdByID = dr("createdByID")
            If IsNumeric(dr("lastModifiedByID")) = True Then Me._lastModifiedByID = dr("lastModifiedByID")
            ' Dates and flags are copied only when not NULL; otherwise the construction-time
            ' dates and False flags stay.
            If IsDBNull(dr("createdDate")) = False Then Me._createdDate = dr("createdDate")
            If IsDBNull(dr("lastModifiedDate")) = False Then Me._lastModifiedDate = dr("lastModifiedDate")
            If IsDBNull(dr("isActive")) = False Then Me._isActive = dr("isActive")
            If IsDBNull(dr("isDeleted")) = False Then Me._isDeleted = dr("isDeleted")
            If IsDBNull(dr("isSystem")) = False Then Me._isSystem = dr("isSystem")
            Me._label = Trim(dr("label").ToString)
            If IsNumeric(dr("objectID")) = True Then Me._objectID = dr("objectID")
    ' Uses the same numeric check, so a NULL fieldID leaves the link to the changed field at
    ' 0.
    If IsNumeric(dr("fieldID")) = True Then Me._fieldID = dr("fieldID")
    Me._value = Trim(dr("value").ToString)
    Me._object__GuID = Trim(dr("object__GuID").ToString)
    Me._object__Name = Trim(dr("object__Name").ToString)
    Me._object__Label = Trim(dr("object__Label").ToString)
    Me._object__PluralLabel = Trim(dr("object__PluralLabel").ToString)
    Me._field__Name = Trim(dr("field__Name").ToString)
            ' The user name columns are trimmed the same way, so a NULL name reads as an empty
            ' string.
            Me._owner__Name = Trim(dr("owner__Name").ToString)
            Me._createdBy__Name = Trim(dr("createdBy__Name").ToString)
            Me._lastModifiedBy__Name = Trim(dr("lastModifiedBy__Name").ToString)
        Else
            Me._ID = 0
        End If
    End Sub

#End Region 'OnLoad
End Class
