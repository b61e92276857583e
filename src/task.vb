Imports Core.Libraries
Imports System.Data.SqlClient

''' <summary>
''' Holds one task record in memory: the fields with public setters are what Tasks reads when it
''' validates, inserts or updates a task, while identity, audit and joined display values are
''' read-only and filled only from a stored row. The private OnLoad fetches the row for the current
''' _ID through Tasks.GetTask and copies each column into the backing fields, turning NULL text into
''' empty strings and leaving other NULL columns at their current values. The connection string and
''' acting user ID given to the constructor are passed on to that Tasks instance, so the lookup runs
''' as the same user against the same database.
''' </summary>
Public Class Task
    Inherits BaseBal

#Region " Constructors "
    ''' <summary>
    ''' One connection per instance, built from the constructor's string; the field initializer's
    ''' empty connection is replaced as soon as the constructor runs, and nothing in this class
    ''' opens it.
    ''' </summary>
    Private _connection As New SqlConnection
    ''' <summary>
    ''' The connection string and acting user ID are kept so OnLoad can build a Tasks object that
    ''' queries as the same user.
    ''' </summary>
    Private _connectionString As String = ""
    Private _currentuserID As Int32 = 0

    ''' <summary>
    ''' Only stores settings: no row is read here, so every field keeps its initial value until
    ''' OnLoad or a setter fills it.
    ''' </summary>
    Public Sub New(ByVal connectionString As String, ByVal currentuserID As Int32)
        _connection = New SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID
    End Sub

    Public Sub New(ByVal ID As Int32, ByVal connectionString As String, ByVal currentuserID As Int32)
        _connection = New SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID
        _ID = ID
        OnLoad()
    End Sub
#End Region

#Region " Properties "
    ''' <summary>
    ''' Backing fields; ID, GuID, the audit fields and IsDeleted have no setters and get values only
    ''' from a loaded row.
    ''' </summary>
    Private _ID As Int32
    Private _guID As String
    Private _name As String
    Private _description As String
    Private _ownerID As Int32
    Private _createdByID As Int32
    Private _lastModifiedByID As Int32
    Private _createdDate As DateTime
    Private _lastModifiedDate As DateTime
    Private _isActive As Boolean
    Private _isDeleted As Boolean
    Private _userID As Int32
    Private _parentObjectID As Int32
    Private _parentID As Int32
    Private _isClosed As Boolean
    Private _isReminderSet As Boolean
    Private _subject As String
    Private _body As String
    Private _starttime As DateTime = New DateTime(1900, 1, 1)
    Private _endtime As DateTime = New DateTime(1900, 1, 1)
    Private _reminderdatetime As DateTime = New DateTime(1900, 1, 1)
    Private _status As String
    Private _type As String
    Private _priority As String
    ''' <summary>
    ''' Double-underscore fields hold display values of related records (user, parent object, owner,
    ''' creator, last modifier) read from the task row; Tasks never writes them back.
    ''' </summary>
    Private _user__GuID As String
    Private _user__Name As String
    Private _parentObject__GuID As String
    Private _parentObject__Name As String
    Private _parentObject__Label As String
    Private _parentObject__PluralLabel As String
    Private _owner__Name As String
    Private _createdBy__Name As String
    Private _lastModifiedBy__Name As String

    ''' <summary>
    ''' Within this class _ID is changed only by OnLoad, which sets it to 0 when no row matches, so
    ''' 0 marks a task that was not found; UpdateTask uses this value in its Where clause.
    ''' </summary>
    Public ReadOnly Property ID As Int32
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

    ''' <summary>
    ''' UpdateTask writes this owner only when the acting user ID is above 0, otherwise the guest
    ''' ID; InsertTask ignores it and stores the acting user, or the guest, as owner.
    ''' </summary>
    Public Property OwnerID As Int32
        Get
            Return _ownerID
        End Get
        Set(value As Int32)
            _ownerID = value
        End Set
    End Property

    Public ReadOnly Property CreatedByID As Int32
        Get
            Return _createdByID
        End Get
    End Property

    Public ReadOnly Property LastModifiedByID As Int32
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

    ''' <summary>
    ''' Sent as 1 or 0 by UpdateTask; InsertTask leaves isActive out of its column list.
    ''' </summary>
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

    ''' <summary>
    ''' Tasks treats 0 or a negative value as unset and stores NULL; ParentObjectID and ParentID
    ''' follow the same rule.
    ''' </summary>
    Public Property UserID As Int32
        Get
            Return _userID
        End Get
        Set(value As Int32)
            _userID = value
        End Set
    End Property

    Public Property ParentObjectID As Int32
        Get
            Return _parentObjectID
        End Get
        Set(value As Int32)
            _parentObjectID = value
        End Set
    End Property

    Public Property ParentID As Int32
        Get
            Return _parentID
        End Get
        Set(value As Int32)
            _parentID = value
        End Set
    End Property

    Public Property IsClosed As Boolean
        Get
            Return _isClosed
        End Get
        Set(value As Boolean)
            _isClosed = value
        End Set
    End Property

    Public Property IsReminderSet As Boolean
        Get
            Return _isReminderSet
        End Get
        Set(value As Boolean)
            _isReminderSet = value
        End Set
    End Property

    Public Property Subject As String
        Get
            Return _subject
        End Get
        Set(value As String)
            _subject = value
        End Set
    End Property

    Public Property Body As String
        Get
            Return _body
        End Get
        Set(value As String)
            _body = value
        End Set
    End Property

    ''' <summary>
    ''' Tasks stores NULL only when this equals exactly 1 January 1900 at midnight; any other value,
    ''' including DateTime's default, is sent as is. EndTime and ReminderDateTime follow the same
    ''' rule.
    ''' </summary>
    Public Property StartTime As DateTime
        Get
            Return _starttime
        End Get
        Set(value As DateTime)
            _starttime = value
        End Set
    End Property

    Public Property EndTime As DateTime
        Get
            Return _endtime
        End Get
        Set(value As DateTime)
            _endtime = value
        End Set
    End Property

    Public Property ReminderDateTime As DateTime
        Get
            Return _reminderdatetime
        End Get
        Set(value As DateTime)
            _reminderdatetime = value
        End Set
    End Property

    Public Property Status As String
        Get
            Return _status
        End Get
        Set(value As String)
            _status = value
        End Set
    End Property

    Public Property Type As String
        Get
            Return _type
        End Get
        Set(value As String)
            _type = value
        End Set
    End Property

    Public Property Priority As String
        Get
            Return _priority
        End Get
        Set(value As String)
            _priority = value
        End Set
    End Property

    Public ReadOnly Property User__GuID As String
        Get
            Return _user__GuID
        End Get
    End Property

    Public ReadOnly Property User__Name As String
        Get
            Return _user__Name
        End Get
    End Property

    Public ReadOnly Property ParentObject__GuID As String
        Get
            Return _parentObject__GuID
        End Get
    End Property

    Public ReadOnly Property ParentObject__Name As String
        Get
            Return _parentObject__Name
        End Get
    End Property

    Public ReadOnly Property ParentObject__Label As String
        Get
            Return _parentObject__Label
        End Get
    End Property

    Public ReadOnly Property ParentObject__PluralLabel As String
        Get
            Return _parentObject__PluralLabel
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
#End Region

#Region "Methods"
    ''' <summary>
    ''' Fills the fields from the row for the current _ID, using a fresh Tasks built with the same
    ''' connection string and user; GetTask returns Nothing when no row matches.
    ''' </summary>
    Private Sub OnLoad()
        Dim dr As DataRow
        Dim _tasks As New Tasks(_connectionString, _currentuserID)

        dr = _tasks.GetTask(_ID)
        If (Not dr Is Nothing) Then
            ' Text columns go through ToString and Trim, so a NULL column becomes an empty string
            ' rather than Nothing and surrounding spaces are dropped.
            _guID = Trim(dr.Item("guID").ToString)
            _name = Trim(dr.Item("name").ToString)
            _description = Trim(dr.Item("description").ToString)
            ' IsNumeric is False for DBNull, so a NULL ID column leaves the field at its current
            ' value, 0 on a fresh object; the other ID columns use the same guard.
            If (IsNumeric(dr.Item("ownerID"))) Then _ownerID = dr.Item("ownerID")
            If (IsNumeric(dr.Item("createdByID"))) Then _createdByID = dr.Item("createdByID")
            If (IsNumeric(dr.Item("lastModifiedByID"))) Then _lastModifiedByID = dr.Item("lastModifiedByID")
            ' Dates and flags check IsDBNull instead, so a NULL keeps the field's current value
            ' rather than raising a cast error.
            If (Not IsDBNull(dr.Item("createdDate"))) Then _createdDate = dr.Item("createdDate")
            If (Not IsDBNull(dr.Item("lastModifiedDate"))) Then _lastModifiedDate = dr.Item("lastModifiedDate")
            If (Not IsDBNull(dr.Item("isActive"))) Then _isActive = dr.Item("isActive")
            If (Not IsDBNull(dr.Item("isDeleted"))) Then _isDeleted = dr.Item("isDeleted")
            If (IsNumeric(dr.Item("userID"))) Then _userID = dr.Item("userID")
            If (IsNumeric(dr.Item("parentObjectID"))) Then _parentObjectID = dr.Item("parentObjectID")
            If (IsNumeric(dr.Item("parentID"))) Then _parentID = dr.Item("parentID")
            If (Not IsDBNull(dr.Item("isClosed"))) Then _isClosed = dr.Item("isClosed")
            If (Not IsDBNull(dr.Item("isReminderSet"))) Then _isReminderSet = dr.Item("isReminderSet")
            _subject = Trim(dr.Item("subject").ToString)
            _body = Trim(dr.Item("body").ToString)
            If (Not IsDBNull(dr.Item("starttime"))) Then _starttime = dr.Item("starttime")
            If (Not IsDBNull(dr.Item("endtime"))) Then _endtime = dr.Item("endtime")
            If (Not IsDBNull(dr.Item("reminderdatetime"))) Then _reminderdatetime = dr.Item("reminderdatetime")
            _status = Trim(dr.Item("status").ToString)
            _type = Trim(dr.Item("type").ToString)
            _priority = Trim(dr.Item("priority").ToString)
            ' These joined columns must exist in the row GetTasks returns; DataRow.Item throws
            ' ArgumentException for an unknown column name, which would stop the load part-way.
            _user__GuID = Trim(dr.Item("user__GuID").ToString)
            _user__Name = Trim(dr.Item("user__Name").ToString)
            _parentObject__GuID = Trim(dr.Item("parentObject__GuID").ToString)
            _parentObject__Name = Trim(dr.Item("parentObject__Name").ToString)
            _parentObject__Label = Trim(dr.Item("parentObject__Label").ToString)
            _parentObject__PluralLabel = Trim(dr.Item("parentObject__PluralLabel").ToString)
            _owner__Name = Trim(dr.Item("owner__Name").ToString)
            _createdBy__Name = Trim(dr.Item("createdBy__Name").ToString)
            _lastModifiedBy__Name = Trim(dr.Item("lastModifiedBy__Name").ToString)
        Else
            ' No matching row: only _ID is reset to 0, so callers can test ID to tell a found task
            ' from a missing one, while the other fields keep whatever they held.
            _ID = 0
        End If
    End Sub

#End Region

End Class
