Imports Core.Libraries
Imports Core.Dals
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web

''' <summary>
''' Holds one stored e-mail message: subject, body, headers, sender, recipients, flags, dates,
''' status and audit names. It is filled from a single row fetched through EmailMessages.
''' </summary>
Public Class EmailMessage
    Inherits BaseBal

#Region "Properties"
    Private _connection As New SqlConnection
    Private _connectionString As String = ""
    Private _currentuserID As Integer = 0

    ''' <summary>
    ''' Stays 0 when no ID was given or when no row was found, so callers can check ID to see
    ''' whether a record loaded.
    ''' </summary>
    Private _ID As Integer
    Private _guID As String
    Private _name As String = ""
    Private _description As String = ""
    Private _ownerID As Integer
    Private _createdByID As Integer
    Private _lastModifiedByID As Integer
    Private _createdDate As Date
    Private _lastModifiedDate As Date
    Private _isActive As Boolean
    Private _isDeleted As Boolean
    Private _parentObjectID As Integer
    Private _parentID As Integer
    ''' <summary>
    ''' Fields from here to _status describe the message itself. The three fields after them hold
    ''' display names read from the row's owner__Name, createdBy__Name and lastModifiedBy__Name
    ''' columns.
    ''' </summary>
    Private _subject As String = ""
    Private _body As String = ""
    Private _headers As String = ""
    Private _fromName As String = ""
    Private _fromAddress As String = ""
    Private _toAddress As String = ""
    Private _CCAddress As String = ""
    Private _BccAddress As String = ""
    Private _isHTMLBody As Boolean
    Private _hasAttachment As Boolean
    Private _isInbound As Boolean
    Private _isViewed As Boolean
    Private _deliveredDate As Date = New DateTime(1900, 1, 1)
    Private _receivedDate As Date = New DateTime(1900, 1, 1)
    Private _status As String = ""
    Private _owner__Name As String
    Private _createdBy__Name As String
    Private _lastModifiedBy__Name As String


    ''' <summary>
    ''' Read-only. Set by the constructor and reset to 0 by OnLoad when the lookup finds nothing.
    ''' </summary>
    Public ReadOnly Property ID() As Integer
        Get
            Return _ID
        End Get
    End Property

    ''' <summary>
    ''' Read-only, filled only by OnLoad from the guID column.
    ''' </summary>
    Public ReadOnly Property GuID() As String
        Get
            Return _guID
        End Get
    End Property

    ''' <summary>
    ''' This and the other setters change only the in-memory value; nothing in this class writes
    ''' them back to the database.
    ''' </summary>
    Public Property Name() As String
        Get
            Return _name
        End Get
        Set(ByVal value As String)
            _name = value
        End Set
    End Property

    Public Property Description() As String
        Get
            Return _description
        End Get
        Set(ByVal value As String)
            _description = value
        End Set
    End Property

    Public Property OwnerID() As Integer
        Get
            Return _ownerID
        End Get
        Set(ByVal value As Integer)
            _ownerID = value
        End Set
    End Property
    ''' <summary>
    ''' The audit fields are read-only and filled only by OnLoad.
    ''' </summary>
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

    Public Property IsActive() As Boolean
        Get
            Return _isActive
        End Get
        Set(ByVal value As Boolean)
            _isActive = value
        End Set
    End Property
    ''' <summary>
    ''' Read-only and filled only by OnLoad. It keeps its default of False when the column is NULL.
    ''' </summary>
    Public ReadOnly Property IsDeleted() As Boolean
        Get
            Return _isDeleted
        End Get
    End Property

    ''' <summary>
    ''' Filled from the parentObjectID column on load, and stays 0 when that column is NULL or not
    ''' numeric.
    ''' </summary>
    Public Property ParentObjectID() As Integer
        Get
            Return _parentObjectID
        End Get
        Set(ByVal value As Integer)
            _parentObjectID = value
        End Set
    End Property

    Public Property ParentID() As Integer
        Get
            Return _parentID
        End Get
        Set(ByVal value As Integer)
            _parentID = value
        End Set
    End Property

    Public Property Subject() As String
        Get
            Return _subject
        End Get
        Set(ByVal value As String)
            _subject = value
        End Set
    End Property

    Public Property Body() As String
        Get
            Return _body
        End Get
        Set(ByVal value As String)
            _body = value
        End Set
    End Property

    Public Property Headers() As String
        Get
            Return _headers
        End Get
        Set(ByVal value As String)
            _headers = value
        End Set
    End Property

    Public Property FromName() As String
        Get
            Return _fromName
        End Get
        Set(ByVal value As String)
            _fromName = value
        End Set
    End Property

    Public Property FromAddress() As String
        Get
            Return _fromAddress
        End Get
        Set(ByVal value As String)
            _fromAddress = value
        End Set
    End Property

    Public Property ToAddress() As String
        Get
            Return _toAddress
        End Get
        Set(ByVal value As String)
            _toAddress = value
        End Set
    End Property

    Public Property CCAddress() As String
        Get
            Return _CCAddress
        End Get
        Set(ByVal value As String)
            _CCAddress = value
        End Set
    End Property

    Public Property BccAddress() As String
        Get
            Return _BccAddress
        End Get
        Set(ByVal value As String)
            _BccAddress = value
        End Set
    End Property

    Public Property IsHTMLBody() As Boolean
        Get
            Return _isHTMLBody
        End Get
        Set(ByVal value As Boolean)
            _isHTMLBody = value
        End Set
    End Property

    Public Property HasAttachment() As Boolean
        Get
            Return _hasAttachment
        End Get
        Set(ByVal value As Boolean)
            _hasAttachment = value
        End Set
    End Property

    Public Property IsInbound() As Boolean
        Get
            Return _isInbound
        End Get
        Set(ByVal value As Boolean)
            _isInbound = value
        End Set
    End Property

    Public Property IsViewed() As Boolean
        Get
            Return _isViewed
        End Get
        Set(ByVal value As Boolean)
            _isViewed = value
        End Set
    End Property

    ''' <summary>
    ''' Keeps the default Date value when the stored column is NULL. ReceivedDate behaves the same
    ''' way.
    ''' </summary>
    Public Property DeliveredDate() As Date
        Get
            Return _deliveredDate
        End Get
        Set(ByVal value As Date)
            _deliveredDate = value
        End Set
    End Property

    Public Property ReceivedDate() As Date
        Get
            Return _receivedDate
        End Get
        Set(ByVal value As Date)
            _receivedDate = value
        End Set
    End Property

    Public Property Status() As String
        Get
            Return _status
        End Get
        Set(ByVal value As String)
            _status = value
        End Set
    End Property

    ''' <summary>
    ''' The three name properties are read-only and are filled only from the loaded row.
    ''' </summary>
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
    ''' Only an ID greater than 0 triggers a database load. With 0 or a negative ID, every field
    ''' keeps its type default and no query runs.
    ''' </summary>
    Public Sub New(ByVal connectionString As String, ByVal currentuserID As Integer, Optional ByVal ID As Integer = 0, Optional ByVal eventlogDal As EventLog = Nothing)
        _connection = New SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID
        _ID = ID
        If ID > 0 Then
            OnLoad()
        End If
    End Sub
#End Region

#Region "OnLoad"
    ''' <summary>
    ''' Fetches the row through EmailMessages.GetEmailMessage using the connection string and user
    ''' ID stored by the constructor, then copies each column into its field.
    ''' </summary>
    Private Sub OnLoad()

        Dim emailmessagesDal As New EmailMessages(_connectionString, _currentuserID)
        Dim dr As DataRow = emailmessagesDal.GetEmailMessage(_ID)
        If Not dr Is Nothing Then
            ' DBNull.ToString returns an empty string, so NULL text columns become "" rather than
            ' Nothing. Trim also removes leading and trailing whitespace.
            _guID = Trim(dr.Item("guID").ToString)
            _name = Trim(dr.Item("name").ToString)
            _description = Trim(dr.Item("description").ToString)
            ' IsNumeric is False for DBNull, so a NULL integer column leaves the field at 0
            ' instead of throwing on conversion.
            If IsNumeric(dr.Item("ownerID")) Then
                _ownerID = dr.Item("ownerID")
            End If
            If IsNumeric(dr.Item("createdByID")) Then
                _createdByID = dr.Item("createdByID")
            End If
            If IsNumeric(dr.Item("lastModifiedByID")) Then
                _lastModifiedByID = dr.Item("lastModifiedByID")
            End If
            ' The DBNull check comes first because assigning DBNull to a Date would throw. A NULL
            ' date leaves the default Date value.
            If Not IsDBNull(dr.Item("createdDate")) Then
                _createdDate = dr.Item("createdDate")
            End If
            If Not IsDBNull(dr.Item("lastModifiedDate")) Then
                _lastModifiedDate = dr.Item("lastModifiedDate")
            End If
            ' A NULL flag column leaves the Boolean at False. Non-null values are converted
            ' implicitly from the column value.
            If Not IsDBNull(dr.Item("isActive")) Then
                _isActive = dr.Item("isActive")
            End If
            If Not IsDBNull(dr.Item("isDeleted")) Then
                _isDeleted = dr.Item("isDeleted")
            End If
            If IsNumeric(dr.Item("parentObjectID")) Then
                _parentObjectID = dr.Item("parentObjectID")
            End If
            If IsNumeric(dr.Item("parentID")) Then
                _parentID = dr.Item("parentID")
            End If
            _subject = Trim(dr.Item("subject").ToString)
            ' Body and headers are trimmed like the other text fields, so leading and trailing
            ' whitespace in the stored message is removed.
            _body = Trim(dr.Item("body").ToString)
            _headers = Trim(dr.Item("headers").ToString)
            _fromName = Trim(dr.Item("fromName").ToString)
            _fromAddress = Trim(dr.Item("fromAddress").ToString)
            _toAddress = Trim(dr.Item("toAddress").ToString)
            _CCAddress = Trim(dr.Item("CCAddress").ToString)
            _BccAddress = Trim(dr.Item("BccAddress").ToString)
            If Not IsDBNull(dr.Item("isHTMLBody")) Then
                _isHTMLBody = dr.Item("isHTMLBody")
            End If
            If Not IsDBNull(dr.Item("hasAttachment")) Then
                _hasAttachment = dr.Item("hasAttachment")
            End If
            If Not IsDBNull(dr.Item("isInbound")) Then
                _isInbound = dr.Item("isInbound")
            End If
            If Not IsDBNull(dr.Item("isViewed")) Then
                _isViewed = dr.Item("isViewed")
            End If
            If Not IsDBNull(dr.Item("deliveredDate")) Then
                _deliveredDate = dr.Item("deliveredDate")
            End If
            If Not IsDBNull(dr.Item("receivedDate")) Then
                _receivedDate = dr.Item("receivedDate")
            End If
            ' Status is kept as trimmed text exactly as stored.
            _status = Trim(dr.Item("status").ToString)
            _owner__Name = Trim(dr.Item("owner__Name").ToString)
            _createdBy__Name = Trim(dr.Item("createdBy__Name").ToString)
            _lastModifiedBy__Name = Trim(dr.Item("lastModifiedBy__Name").ToString)
        Else
            ' Resetting _ID to 0 marks the instance as not found even though a positive ID was
            ' requested.
            _ID = 0
        End If

    End Sub
#End Region

End Class
