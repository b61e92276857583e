Imports Core.Libraries
Imports System.Data.SqlClient

''' <summary>
''' Data access for login history rows. One SqlConnection is created in the constructor and reused
''' by every direct query method. Each of those methods opens the connection, runs one command and
''' closes it again. Single-row and list reads go through GetLoginHistories, while the guid lookup
''' and the duplicate search query vwLoginHistory directly.
''' </summary>
Public Class LoginHistories
	Inherits BaseBal

	''' <summary>
	''' _currentuserID picks who is written to the audit columns. A value above zero is used as is,
	''' and zero or a negative value falls back to _guestuserID.
	''' </summary>
	Private _connection As New SqlConnection, _connectionString As String = "", _currentuserID As Integer = 0
	''' <summary>
	''' The timeout is in seconds and is copied onto each SqlCommand when it is built, so 1200
	''' allows a command 20 minutes. Both user ids default to 1.
	''' </summary>
	Private _sqlCommandTimeout As Integer = 1200, _administratorID As Integer = 1, _guestuserID As Integer = 1

	''' <summary>
	''' Set this before calling a query method, because commands already running keep the timeout
	''' they were given.
	''' </summary>
	Public Property SQLCommandTimeout() As Integer
		Get
			Return _sqlCommandTimeout
		End Get
		Set(value As Integer)
			_sqlCommandTimeout = value
		End Set
	End Property

	Public Property AdministratorID() As Integer
		Get
			Return _administratorID
		End Get
		Set(value As Integer)
			_administratorID = value
		End Set
	End Property

	''' <summary>
	''' Used in place of the current user in ownerID, createdByID and lastModifiedByID whenever this
	''' instance was built with a user id of 0 or less.
	''' </summary>
	Public Property GuestuserID() As Integer
		Get
			Return _guestuserID
		End Get
		Set(value As Integer)
			_guestuserID = value
		End Set
	End Property

	''' <summary>
	''' Opens nothing. The connection string is kept so that Objects helpers can be built with it,
	''' and the SqlConnection serves the direct commands below.
	''' </summary>
	Public Sub New(connectionString As String, currentuserID As Integer)
		_connection = New SqlConnection(connectionString)
		_connectionString = connectionString
		_currentuserID = currentuserID
	End Sub


	''' <summary>
	''' Generic reader. The projection, filter, ordering and row range are passed unchanged to
	''' Objects.GetObjectRecords for the "LoginHistory" object, together with two trailing empty
	''' strings. Placeholders used in whereString must appear as keys in whereParams.
	''' </summary>
	Public Function GetLoginHistories(Optional selectString As String = "*", Optional whereString As String = "", Optional whereParams As Hashtable = Nothing, Optional orderbystring As String = "", Optional startRowNumber As Integer = 0, Optional endRowNumber As Integer = 0) As DataTable
		Dim _objects As New Objects(_connectionString, _currentuserID)
		Dim _datatable As DataTable = _objects.GetObjectRecords("LoginHistory", selectString, whereString, whereParams, orderbystring, startRowNumber, endRowNumber, "", "")

		Return _datatable
	End Function

	''' <summary>
	''' Returns the first matching row, or Nothing when there is no match. OnLoad relies on that
	''' Nothing to reset the loaded ID to 0.
	''' </summary>
	Public Function GetLoginHistory(ID As Integer) As DataRow
		Dim _datatable As DataTable, _whereClauses As New List(Of String), _whereParams As Hashtable
		_whereClauses.Add("ID=@ID")
		_whereParams = New Hashtable
		_whereParams.Add("@ID", ID)
		' With one clause, Join yields just "ID=@ID". The list form lets more clauses be added and
		' joined with " And ".
		_datatable = GetLoginHistories("*", String.Join(" And ", _whereClauses.ToArray), _whereParams, "", 0, 0)
		If _datatable.Rows.Count > 0 Then
			Return _datatable.Rows(0)
		Else
			Return Nothing
		End If
	End Function

	''' <summary>
	''' Returns all columns of active rows only, ordered by name, with no row range (0, 0). isActive
	''' is matched against 1, which is the value UpdateLoginHistory writes for an active row.
	''' </summary>
	Public Function GetSelectorLoginHistories() As DataTable
		Dim _whereClauses As New List(Of String), _whereParams As Hashtable
		_whereClauses.Add("isActive=@isActive")
		_whereParams = New Hashtable
		_whereParams.Add("@isActive", 1)
		Return GetLoginHistories("*", String.Join(" And ", _whereClauses.ToArray), _whereParams, "name", 0, 0)
	End Function

	''' <summary>
	''' Returns 0 both for a blank guid and for a guid with no matching row, so callers cannot tell
	''' those two cases apart.
	''' </summary>
	Public Function GetIdByGuID(guID As String) As Integer

		' The VB Trim of Nothing gives an empty string, so a Nothing or whitespace-only guid
		' returns 0 without touching the database.
		If Len(Trim(guID)) > 0 Then
			Dim _query As String = "Select id as myid From vwLoginHistory Where guID=@guID;"
			_connection.Open()
			Dim _command As New SqlCommand(_query, _connection)
			_command.CommandTimeout = _sqlCommandTimeout
			_command.Parameters.Clear()
			_command.Parameters.AddWithValue("@guID", guID)

			' Fill leaves an already open connection open, so the explicit Close below is what
			' releases it.
			Dim _datatable As New DataTable, _sqlda As New SqlDataAdapter
			_sqlda.SelectCommand = _command
			Try
				_sqlda.Fill(_datatable)
			Finally
				_connection.Close()
			End Try

			If _datatable.Rows.Count > 0 Then
				' The query aliases id as myid, which is why the column is read under that name.
				Return CInt(_datatable.Rows(0)("myid"))
			End If
		End If

		Return 0
	End Function

	''' <summary>
	''' Finds other rows with the same name. For example, id 5 and name "A" returns every "A" row
	''' except row 5. For a record that is not yet saved, pass id 0 so that every same-name row with
	''' a nonzero id counts.
	''' </summary>
	Public Function GetDuplicateLoginHistories(id As Integer, name As String) As DataTable
		Dim _query As String = "Select * From vwLoginHistory Where id<>@id And name=@name;"
		_connection.Open()
		Dim _command As New SqlCommand(_query, _connection)
		_command.CommandTimeout = _sqlCommandTimeout
		_command.Parameters.Clear()
		_command.Parameters.AddWithValue("@id", id)
		_command.Parameters.AddWithValue("@name", name)

		Dim _datatable As New DataTable, _sqlda As New SqlDataAdapter
		_sqlda.SelectCommand = _command
		Try
			_sqlda.Fill(_datatable)
		Finally
			_connection.Close()
		End Try
		Return _datatable
	End Function

	''' <summary>
	''' Inserts one row and returns its new identity. ID, guID, createdDate, lastModifiedDate,
	''' isActive and isDeleted are not in the column list, so the database decides their values.
	''' </summary>
	Public Function InsertLoginHistory(loginhistory As LoginHistory) As ReturnItem
		Dim _query As String = "Insert Into [LoginHistory] (name,[description],ownerID,createdByID,lastModifiedByID,logintime,userID,hostAddress,[status],[url],browserName,browserType,browserVersion,browserPlatform) Values (@name,@description,@ownerID,@createdByID,@lastModifiedByID,@logintime,@userID,@hostAddress,@status,@url,@browserName,@browserType,@browserVersion,@browserPlatform);"
		_connection.Open()
		Dim _command As New SqlCommand(_query, _connection)
		_command.CommandTimeout = _sqlCommandTimeout
		_command.Parameters.Clear()
		_command.Parameters.AddWithValue("@name", loginhistory.Name)
		_command.Parameters.AddWithValue("@description", loginhistory.Description)
		' All three audit columns get the same user. For example, with currentuserID 0 and
		' GuestuserID 1, ownerID, createdByID and lastModifiedByID are all 1. The object's own
		' OwnerID is ignored on insert.
		If _currentuserID > 0 Then
			_command.Parameters.AddWithValue("@ownerID", _currentuserID)
		Else
			_command.Parameters.AddWithValue("@ownerID", _guestuserID)
		End If
		If _currentuserID > 0 Then
			_command.Parameters.AddWithValue("@createdByID", _currentuserID)
		Else
			_command.Parameters.AddWithValue("@createdByID", _guestuserID)
		End If
		If _currentuserID > 0 Then
			_command.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
		Else
			_command.Parameters.AddWithValue("@lastModifiedByID", _guestuserID)
		End If

		_command.Parameters.AddWithValue("@logintime", loginhistory.LoginTime)
		_command.Parameters.AddWithValue("@userID", loginhistory.UserID)
		_command.Parameters.AddWithValue("@hostAddress", loginhistory.HostAddress)
		_command.Parameters.AddWithValue("@status", loginhistory.Status)
		_command.Parameters.AddWithValue("@browserName", loginhistory.BrowserName)
		_command.Parameters.AddWithValue("@browserType", loginhistory.BrowserType)
		_command.Parameters.AddWithValue("@browserVersion", loginhistory.BrowserVersion)
		_command.Parameters.AddWithValue("@browserPlatform", loginhistory.BrowserPlatform)
		_command.Parameters.AddWithValue("@url", loginhistory.URL)
		' The SELECT is appended to the same batch. That way ExecuteScalar returns the identity
		' created by this INSERT in this scope, not one produced by a trigger.
		_command.CommandText += "Select SCOPE_IDENTITY();"
		Dim _loginhistoryId As Integer = 0
		Try
			_loginhistoryId = CInt(_command.ExecuteScalar())
		Finally
			_connection.Close()
		End Try
		' Success is judged only by the identity being above zero. The new id travels as the third
		' ReturnItem argument, and the message is left empty.
		Return New ReturnItem(_loginhistoryId > 0, "", _loginhistoryId)
	End Function

	''' <summary>
	''' Overwrites every editable column of the row with the given ID. createdByID and createdDate
	''' are not in the SET list and stay untouched. lastModifiedDate becomes the UTC time of this
	''' call, not the object's LastModifiedDate.
	''' </summary>
	Public Function UpdateLoginHistory(loginhistory As LoginHistory) As ReturnItem
		Dim _query As String = "Update [LoginHistory] Set name=@name,[description]=@description,ownerID=@ownerID,lastModifiedByID=@lastModifiedByID,lastModifiedDate=@lastModifiedDate,logintime=@logintime,userID=@userID,hostAddress=@hostAddress,[status]=@status,[url]=@url,browserName=@browserName,browserType=@browserType,browserVersion=@browserVersion,browserPlatform=@browserPlatform,isActive=@isActive Where ID=@ID;"
		_connection.Open()
		Dim _command As New SqlCommand(_query, _connection)
		_command.CommandTimeout = _sqlCommandTimeout
		_command.Parameters.Clear()
		_command.Parameters.AddWithValue("@ID", loginhistory.ID)
		_command.Parameters.AddWithValue("@name", loginhistory.Name)
		_command.Parameters.AddWithValue("@description", loginhistory.Description)
		' The object's OwnerID is kept only for a real current user. An update made with a user id
		' of 0 or less reassigns the owner to the guest id.
		If _currentuserID > 0 Then
			_command.Parameters.AddWithValue("@ownerID", loginhistory.OwnerID)
		Else
			_command.Parameters.AddWithValue("@ownerID", _guestuserID)
		End If
		If _currentuserID > 0 Then
			_command.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
		Else
			_command.Parameters.AddWithValue("@lastModifiedByID", _guestuserID)
		End If

		_command.Parameters.AddWithValue("@lastModifiedDate", Date.UtcNow)
		_command.Parameters.AddWithValue("@logintime", loginhistory.LoginTime)
		_command.Parameters.AddWithValue("@userID", loginhistory.UserID)
		_command.Parameters.AddWithValue("@hostAddress", loginhistory.HostAddress)
		_command.Parameters.AddWithValue("@status", loginhistory.Status)
		_command.Parameters.AddWithValue("@browserName", loginhistory.BrowserName)
		_command.Parameters.AddWithValue("@browserType", loginhistory.BrowserType)
		_command.Parameters.AddWithValue("@browserVersion", loginhistory.BrowserVersion)
		_command.Parameters.AddWithValue("@browserPlatform", loginhistory.BrowserPlatform)
		_command.Parameters.AddWithValue("@url", loginhistory.URL)
		' IsActive is stored as 1 or 0. A freshly constructed object has IsActive False, so
		' updating it without setting IsActive marks the row inactive.
		_command.Parameters.AddWithValue("@isActive", IIf(loginhistory.IsActive = True, 1, 0))
		' The affected-row count is not read, so the returned flag depends only on loginhistory.ID
		' being above zero.
		Try
			_command.ExecuteNonQuery()
		Finally
			_connection.Close()
		End Try
		Return New ReturnItem(loginhistory.ID > 0, "", loginhistory.ID)
	End Function

	''' <summary>
	''' Wraps the single id in a list so that deletion has only one code path.
	''' </summary>
	Public Function DeleteLoginHistory(ID As Integer) As ReturnItem
		Dim _iDs As New List(Of Integer)
		_iDs.Add(ID)
		Return DeleteLoginHistories(_iDs)
	End Function

	''' <summary>
	''' A Nothing list throws on IDs.Count. An empty list runs no SQL and reports success with an
	''' empty message. The ids are Integers turned into text with CStr, so {3, 7} builds "Delete
	''' From [LoginHistory] Where ID In (3,7);". A duplicate id just repeats inside IN.
	''' </summary>
	Public Function DeleteLoginHistories(IDs As List(Of Integer)) As ReturnItem
		Dim _isSuccess As Boolean = True, _errorInfo As String = ""
		If IDs.Count > 0 Then
			Dim _iDstrings As New List(Of String)
			For Each _id As Integer In IDs
				_iDstrings.Add(CStr(_id))
			Next
			Dim _query As String = "Delete From [LoginHistory] Where ID In (" & String.Join(",", _iDstrings.ToArray()) & ");"

			Try
				_connection.Open()
				Dim _command As New SqlCommand(_query, _connection)
				_command.CommandTimeout = _sqlCommandTimeout
				_command.ExecuteNonQuery()
				_connection.Close()
				_isSuccess = True
			Catch ex As Exception
				_errorInfo = ex.ToString
				If _connection.State = ConnectionState.Open Then _connection.Close()
				_isSuccess = False
			End Try
		End If

		Return New ReturnItem(_isSuccess, _errorInfo)
	End Function

End Class

''' <summary>
''' Holds one login history row. The two-argument constructor gives a blank object for inserting,
''' with UTC-now dates and empty strings. The ID constructor fills the fields from
''' LoginHistories.GetLoginHistory. Read-only members are set only by that load. The settable ones
''' are what InsertLoginHistory and UpdateLoginHistory write back.
''' </summary>
Public Class LoginHistory
	Inherits BaseBal

	''' <summary>
	''' The connection string and current user are handed to a LoginHistories instance in OnLoad.
	''' </summary>
	Private _connection As New SqlConnection, _connectionString As String = "", _currentuserID As Integer = 0
	''' <summary>
	''' 0 means the object is not loaded, either because the blank constructor was used or because
	''' the lookup found no row.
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
		Set(value As String)
			_name = value
		End Set
	End Property

	Private _description As String = ""
	Public Property Description() As String
		Get
			Return _description
		End Get
		Set(value As String)
			_description = value
		End Set
	End Property

	Private _ownerID As Integer = 0
	Public Property OwnerID() As Integer
		Get
			Return _ownerID
		End Get
		Set(value As Integer)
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
	''' Starts as the construction time in UTC and is replaced on load only when the column is not
	''' null.
	''' </summary>
	Private _createdDate As Date = Date.UtcNow
	Public ReadOnly Property CreatedDate() As Date
		Get
			Return _createdDate
		End Get
	End Property

	Private _lastModifiedDate As Date = Date.UtcNow
	Public ReadOnly Property LastModifiedDate() As Date
		Get
			Return _lastModifiedDate
		End Get
	End Property

	''' <summary>
	''' Defaults to False. InsertLoginHistory does not send it, while UpdateLoginHistory always
	''' does.
	''' </summary>
	Private _isActive As Boolean = False
	Public Property IsActive() As Boolean
		Get
			Return _isActive
		End Get
		Set(value As Boolean)
			_isActive = value
		End Set
	End Property

	Private _isDeleted As Boolean = False
	Public ReadOnly Property IsDeleted() As Boolean
		Get
			Return _isDeleted
		End Get
	End Property

	''' <summary>
	''' Defaults to the construction time in UTC. Both insert and update write it as given.
	''' </summary>
	Private _loginTime As Date = Date.UtcNow
	Public Property LoginTime() As Date
		Get
			Return _loginTime
		End Get
		Set(value As Date)
			_loginTime = value
		End Set
	End Property

	Private _userID As Integer = 0
	Public Property UserID() As Integer
		Get
			Return _userID
		End Get
		Set(value As Integer)
			_userID = value
		End Set
	End Property

	Private _hostAddress As String = ""
	Public Property HostAddress() As String
		Get
			Return _hostAddress
		End Get
		Set(value As String)
			_hostAddress = value
		End Set
	End Property

	Private _status As String = ""
	Public Property Status() As String
		Get
			Return _status
		End Get
		Set(value As String)
			_status = value
		End Set
	End Property

	Private _browserName As String = ""
	Public Property BrowserName() As String
		Get
			Return _browserName
		End Get
		Set(value As String)
			_browserName = value
		End Set
	End Property

	Private _browserType As String = ""
	Public Property BrowserType() As String
		Get
			Return _browserType
		End Get
		Set(value As String)
			_browserType = value
		End Set
	End Property

	Private _browserVersion As String = ""
	Public Property BrowserVersion() As String
		Get
			Return _browserVersion
		End Get
		Set(value As String)
			_browserVersion = value
		End Set
	End Property

	Private _browserPlatform As String = ""
	Public Property BrowserPlatform() As String
		Get
			Return _browserPlatform
		End Get
		Set(value As String)
			_browserPlatform = value
		End Set
	End Property

	Private _url As String = ""
	Public Property URL() As String
		Get
			Return _url
		End Get
		Set(value As String)
			_url = value
		End Set
	End Property


	''' <summary>
	''' This and the following __ fields are filled only by OnLoad, from same-named columns of the
	''' loaded row. Neither insert nor update writes them.
	''' </summary>
	Private _user__GuID As String = ""
	Public ReadOnly Property User__GuID() As String
		Get
			Return _user__GuID
		End Get
	End Property

	Private _user__Name As String = ""
	Public ReadOnly Property User__Name() As String
		Get
			Return _user__Name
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


	Public Sub New(connectionString As String, currentuserID As Integer)
		_connection = New SqlConnection(connectionString)
		_connectionString = connectionString
		_currentuserID = currentuserID
	End Sub

	''' <summary>
	''' Loads the row at once. If nothing matches, ID becomes 0, so callers should check ID
	''' afterwards.
	''' </summary>
	Public Sub New(ID As Integer, connectionString As String, currentuserID As Integer)
		_connection = New SqlConnection(connectionString)
		_connectionString = connectionString
		_currentuserID = currentuserID
		_ID = ID
		Call OnLoad()
	End Sub

	''' <summary>
	''' Copies one row into the fields. Each named column must exist in the row returned by
	''' GetLoginHistory, or the lookup throws. String columns go through ToString and Trim, so a
	''' null becomes an empty string. Numeric columns are taken only when IsNumeric holds, so a null
	''' ownerID leaves OwnerID at 0. Dates and booleans are taken only when not DBNull, keeping the
	''' constructor defaults otherwise.
	''' </summary>
	Private Sub OnLoad()
		Dim _loginhistories As New LoginHistories(_connectionString, _currentuserID)
		Dim _datarow As DataRow = _loginhistories.GetLoginHistory(_ID)
		If Not _datarow Is Nothing Then
			_guID = Trim(_datarow("guID").ToString)
			_name = Trim(_datarow("name").ToString)
			_description = Trim(_datarow("description").ToString)
			If IsNumeric(_datarow("ownerID")) Then _ownerID = CInt(_datarow("ownerID"))
			If IsNumeric(_datarow("createdByID")) Then _createdByID = CInt(_datarow("createdByID"))
			If IsNumeric(_datarow("lastModifiedByID")) Then _lastModifiedByID = CInt(_datarow("lastModifiedByID"))
			If Not IsDBNull(_datarow("createdDate")) Then _createdDate = CDate(_datarow("createdDate"))
			If Not IsDBNull(_datarow("lastModifiedDate")) Then _lastModifiedDate = CDate(_datarow("lastModifiedDate"))
			If Not IsDBNull(_datarow("isActive")) Then _isActive = CBool(_datarow("isActive"))
			If Not IsDBNull(_datarow("isDeleted")) Then _isDeleted = CBool(_datarow("isDeleted"))
			If Not IsDBNull(_datarow("loginTime")) Then _loginTime = CDate(_datarow("loginTime"))
			If IsNumeric(_datarow("userID")) Then _userID = CInt(_datarow("userID"))
			_hostAddress = Trim(_datarow("hostAddress").ToString)
			_status = Trim(_datarow("status").ToString)
			_browserName = Trim(_datarow("browserName").ToString)
			_browserType = Trim(_datarow("browserType").ToString)
			_browserVersion = Trim(_datarow("browserVersion").ToString)
			_browserPlatform = Trim(_datarow("browserPlatform").ToString)
			_url = Trim(_datarow("url").ToString)

			_user__GuID = Trim(_datarow("user__GuID").ToString)
			_user__Name = Trim(_datarow("user__Name").ToString)
			_owner__Name = Trim(_datarow("owner__Name").ToString)
			_createdBy__Name = Trim(_datarow("createdBy__Name").ToString)
			_lastModifiedBy__Name = Trim(_datarow("lastModifiedBy__Name").ToString)
		Else
			' Clears the requested ID so that a missing row reads as not loaded.
			_ID = 0
		End If
	End Sub

End Class
