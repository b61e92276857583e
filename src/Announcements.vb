#Region "Imports"
Imports System
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.SqlClient
Imports Core.Libraries
#End Region

''' <summary>
''' Handles Announcement records. The write methods wrap the SQL statement in Objects
''' transaction, validation and history calls, in a fixed order. All direct SQL shares the one
''' connection, which each method opens and closes itself.
''' </summary>
Public Class Announcements
	Inherits BaseBal

	#Region "Variables and Properties"
''' <summary>
''' Represents a connection to a SQL Server database.
''' </summary>
	Private _connection As New SqlConnection
	''' <summary>
	''' Passed to every Objects bal created here, so transaction, validation and history work
	''' uses the same database and user as this instance.
	''' </summary>
	Private _connectionString As String = ""
''' <summary>
''' This represents the User.ID of the person modifying the records in the bal.
''' </summary>
	Private _currentuserID As Integer = 0
''' <summary>
''' Gets or sets the number of seconds before a time-out occurs during command execution.
''' </summary>
	Private _sqlCommandTimeout As Integer = 1200
	''' <summary>
	''' Used as CommandTimeout on every command this class executes, including deletes; the
	''' default of 1200 seconds is 20 minutes.
	''' </summary>
	Public Property SQLCommandTimeout As Integer
		Get
			Return _sqlCommandTimeout
		End Get
		Set (Value As Integer)
			_sqlCommandTimeout = Value
		End Set
	End Property
''' <summary>
''' Gets or sets the AdministratorID.
''' </summary>
''' <value>
''' The default value is "1".
''' </value>
	Private _administratorID As Integer = 1
	Public Property AdministratorID As Integer
		Get
			Return _administratorID
		End Get
		Set(value As Integer)
			_administratorID = value
		End Set
	End Property
''' <summary>
''' Gets or sets the Guest_User.ID we use in th db.
''' </summary>
''' <value>
''' The default value is "1".
''' </value>
	Private _guestuserID As Integer = 1
	Public Property GuestuserID As Integer
		Get
			Return _guestuserID
		End Get
		Set(value As Integer)
			_guestuserID = value
		End Set
	End Property
	#End Region

	#Region "New, Dispose"
''' <summary>
''' Constructor for this business layer.  
''' </summary>
''' <param name="connectionString">The default Connection String to the database..</param>
''' <param name="currentuserID">The user.ID of the person performing operations in the bal against the database.</param>
	Public Sub New(ByVal connectionString As String, ByVal currentuserID As Integer)
		' Replaces the initializer's connection. Each method opens and closes it, so a second
		' call on the same instance while one is running would try to open a connection that
		' is already open.
		_connection = New SqlConnection(connectionString)
		_connectionString = connectionString
		_currentuserID = currentuserID
	End Sub

	#End Region

	#Region "Functions"
''' <summary>
''' This function gets a Datatable or array of Announcements
''' </summary>
''' <param name="selectString">Its a normal select string, where fields are seperated by commas. The default value is "*".</param>
''' <param name="whereString">Its the Where condition for the query. The default valut is "". Do not include the "Where" word. </param>
''' <param name="whereParams">The parameters that should be added to the where string.</param>
''' <param name="orderbystring">This would be the orderby string. The default value is "". Do not include the "Order by" word. </param>
''' <param name="startRowNumber">The start of the row. The default value is "0".</param>
''' <param name="endRowNumber">The end of the row. The default value is "0".</param>
''' <returns>DataTable</returns>
	Public Function GetAnnouncements(Optional ByVal selectString As String = "*", Optional ByVal whereString As String = "", Optional ByVal whereParams As Hashtable = Nothing, Optional ByVal orderbystring As String = "", Optional ByVal startRowNumber As Integer = 0, Optional ByVal endRowNumber As Integer = 0) As DataTable 
		Dim objectsBal As New Objects(_connectionString, _currentuserID)	
		' Delegates to GetObjectRecords with the table name "Announcement"; the two trailing
		' arguments are always empty here.
		Return objectsBal.GetObjectRecords("Announcement", selectString, whereString, whereParams, orderbystring, startRowNumber, endRowNumber, "", "")
	End Function

	Public Function GetAnnouncement(ByVal ID As Integer) As DataRow
		Dim items As DataTable
		Dim whereClauses As New List(Of String)
		' The ID is supplied as a parameter, so the where text stays fixed as "ID=@ID".
		whereClauses.Add("ID=@ID")

		Dim whereParams As New Hashtable
		whereParams.Add("@ID", ID)

		items = GetAnnouncements("*", String.Join(" And ", whereClauses.ToArray), whereParams)
		' Only the first row is returned; Nothing means the ID was not found.
		If items.Rows.Count > 0 Then
			Return items.Rows(0)
		Else
			Return Nothing
		End If
	End Function
''' <summary>
''' This function returns announcements base on  are IsActive = 1, orders by Name.
''' </summary>
''' <returns>Datatable</returns>
	Public Function GetSelectorAnnouncements() As DataTable
		Dim whereClauses As New List(Of String)
		' Filters on isActive bound to 1 and sorts by name, ready for a picker list.
		whereClauses.Add("isActive=@isActive")

		Dim whereParams As New Hashtable
		whereParams.Add("@isActive", 1)
		Return GetAnnouncements("*", String.Join(" And ", whereClauses.ToArray), whereParams, "name")
	End Function
''' <summary>
''' This function returns an ID related to the table.
''' </summary>
''' <param name="guID">The guID of the ID that you want to look up.</param>
''' <returns>int</returns>
	Public Function GetIdByGuID(ByVal guID As String) As Integer
		' Blank or null input returns 0 without touching the database.
		If Len(Trim(guID)) > 0 Then
			Dim strSQL As String = "Select id as myid From vwAnnouncement Where guID=@guID;"
			_connection.Open()
			Dim cmd As SqlCommand = New SqlCommand(strSQL, _connection)
			cmd.CommandTimeout = _sqlCommandTimeout
			cmd.Parameters.Clear()
			cmd.Parameters.AddWithValue("@guID", guID)

			Dim resultTable As New DataTable
			Dim adapter As New SqlDataAdapter
			adapter.SelectCommand = cmd
			Try
				adapter.Fill(resultTable)
			Finally
				_connection.Close()
			End Try

			If resultTable.Rows.Count > 0 Then
				' The first row's myid is converted implicitly to Integer; no match falls
				' through to 0.
				Return resultTable.Rows(0)("myid")
			End If
		End If

		Return 0
	End Function
''' <summary>
''' This function gets a DataTable of Duplicate Announcements.
''' </summary>
''' <param name="id">The ID of the object you are checking for duplicates.</param>
''' <param name="name">The name to check for duplicates.</param>
''' <returns>Datatable</returns>
	Public Function GetDuplicateAnnouncements(ByVal id As Integer, ByVal name As String) As DataTable
		' Excludes the record's own id, so a record being updated is not reported as a
		' duplicate of itself; any other row with the same name is returned.
		Dim strSQL As String = "Select * From vwAnnouncement Where id<>@id And name=@name;"
		_connection.Open()
		Dim cmd As SqlCommand = New SqlCommand(strSQL, _connection)
		cmd.CommandTimeout = _sqlCommandTimeout

		cmd.Parameters.Clear()
		cmd.Parameters.AddWithValue("@id", id)
		cmd.Parameters.AddWithValue("@name",name)
		Dim resultTable As New DataTable
		Dim adapter As New SqlDataAdapter
		adapter.SelectCommand = cmd
		Try
			adapter.Fill(resultTable)
		
		' The whole result set is returned so callers can inspect the clashing rows, not just
		' count them.
		Finally
			_connection.Close()
		End Try
		Return resultTable
	End Function
''' <summary>
''' This returns a valid ReturnItem on whether or not the record's field values are valid. 
''' </summary>
''' <param name="announcement">The Announcement object which specifies the field '"values in the database."</param>
''' <param name="actionevent">Determines if its an insert or Update sql execution.</param>
''' <returns>ReturnItem</returns>
	Public Function ValidateAnnouncement(ByVal announcement As Announcement, ByVal actionevent As Objects.ActionEvents) As ReturnItem
		' This command is never executed; it only gathers named values in the same shape that
		' the insert and update use, for GetRecordFieldValuesBySQLParameters.
		Dim cmd As New SqlCommand
		cmd.Parameters.AddWithValue("@ID", announcement.ID)
		cmd.Parameters.AddWithValue("@name", announcement.Name)
		cmd.Parameters.AddWithValue("@description", announcement.Description)
		' Owner, creator and modifier are all taken from the current user, as in the insert,
		' rather than from the object.
		cmd.Parameters.AddWithValue("@ownerID",_currentuserID)
		cmd.Parameters.AddWithValue("@createdByID", _currentuserID)
		cmd.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
		cmd.Parameters.AddWithValue("@order",announcement.Order)
		cmd.Parameters.AddWithValue("@category",announcement.Category)

		' 1900-01-01 acts as the "no date" marker and is sent as NULL. Equals compares the
		' full value, so 1900-01-01 00:00 becomes NULL while 1900-01-01 08:00 is sent as a
		' date.
		If Not announcement.StartDate.Equals(New DateTime(1900, 1, 1)) Then
			cmd.Parameters.AddWithValue("@startdate", announcement.StartDate)
		Else
			cmd.Parameters.AddWithValue("@startdate", DBNull.Value)
		End If

		If Not announcement.EndDate.Equals(New DateTime(1900, 1, 1)) Then
			cmd.Parameters.AddWithValue("@enddate", announcement.EndDate)
		Else
			cmd.Parameters.AddWithValue("@enddate", DBNull.Value)
		End If

		cmd.Parameters.AddWithValue("@ispublic",announcement.IsPublic)
		' IIf gives 1 or 0, matching the integer form the update uses for isActive.
		cmd.Parameters.AddWithValue("@isActive", IIf(announcement.IsActive, 1, 0))

		Dim objectsBal As New Objects(_connectionString, _currentuserID)
		' The field values are built for this announcement's ID, then checked for the given
		' insert or update event; an empty message list means the record passed.
		Return objectsBal.ValidateRecordFieldValues(objectsBal.GetRecordFieldValuesBySQLParameters("Announcement", announcement.ID, cmd.Parameters), actionevent)
	End Function
''' <summary>
''' This function creates a Announcement.
''' </summary>
''' <param name="transactionID">This is the Transaction_.ID from the Transacion_ table, which ties the database records from different tables being modified together '"underneath the hood."</param>
''' <param name="announcement">The Announcement object which specifies the field '"values in the database."</param>
''' <returns>ReturnItem</returns>
	Public Function InsertAnnouncement(ByVal transactionID As Integer, ByVal announcement As Announcement) As ReturnItem
		Dim objectsBal As New Objects(_connectionString, _currentuserID)
		' Looks up the table's ID by name; the transaction, history and access calls below all
		' need it.
		Dim tableID As Integer = objectsBal.GetIdByName("Announcement")
		' Started before the insert runs, and its datasets are handed back to
		' EvaluateTransactionProcess afterwards, so the two calls must stay around the SQL.
		Dim transactionDatasets As DataSet = objectsBal.InitiateTransactionProcess(transactionID, tableID, announcement.ID, Objects.ActionEvents.Insert)
		' isActive is not in the column list, so a new row gets whatever the table supplies
		' for it.
		Dim strSQL As String = "Insert Into [Announcement] (name,[description],ownerID,createdByID,lastModifiedByID,[order],category,startdate,enddate,ispublic) Values (@name,@description,@ownerID,@createdByID,@lastModifiedByID,@order,@category,@startdate,@enddate,@ispublic);"
		_connection.Open()
		Dim cmd As SqlCommand = New SqlCommand(strSQL, _connection)
		cmd.CommandTimeout = _sqlCommandTimeout
		cmd.Parameters.Clear()
		cmd.Parameters.AddWithValue("@name",announcement.Name)
		cmd.Parameters.AddWithValue("@description",announcement.Description)
		cmd.Parameters.AddWithValue("@ownerID",_currentuserID)
		cmd.Parameters.AddWithValue("@createdByID", _currentuserID)
		cmd.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
		cmd.Parameters.AddWithValue("@order",announcement.Order)
		cmd.Parameters.AddWithValue("@category",announcement.Category)

		' Same 1900-01-01 sentinel rule as in ValidateAnnouncement: that exact value is stored
		' as NULL.
		If Not announcement.StartDate.Equals(New DateTime(1900, 1, 1)) Then
			cmd.Parameters.AddWithValue("@startdate", announcement.StartDate)
		Else
			cmd.Parameters.AddWithValue("@startdate", DBNull.Value)
		End If

		If Not announcement.EndDate.Equals(New DateTime(1900, 1, 1)) Then
			cmd.Parameters.AddWithValue("@enddate", announcement.EndDate)
		Else
			cmd.Parameters.AddWithValue("@enddate", DBNull.Value)
		End If

		cmd.Parameters.AddWithValue("@ispublic",announcement.IsPublic)
		' Appended so the same batch returns the new identity; ExecuteScalar hands it back and
		' it is converted implicitly to Integer.
		cmd.CommandText &= "Select SCOPE_IDENTITY();"
		Dim iID As Integer = 0
		Dim validationItem As ReturnItem = Nothing
		Try
			' Validation runs while the connection is open, but it works through its own Objects
			' bal, not through _connection.
			validationItem = ValidateAnnouncement(announcement, Objects.ActionEvents.Insert)
			' The insert runs only when validation produced no messages; otherwise iID stays 0.
			If validationItem.GetMessages.Count = 0 Then iID = cmd.ExecuteScalar()
		Finally
			_connection.Close()
		End Try

		' Runs after the connection is closed, whatever the validation outcome was, with the new ID
		' (0 when nothing was inserted).
		Call objectsBal.EvaluateTransactionProcess(transactionID, tableID, iID, transactionDatasets)
		' The row's stored field values are read back using the new ID, so history records
		' what the database actually holds.
		Dim recordfieldvalues As List(Of Objects.RecordFieldValue) = objectsBal.GetRecordFieldValue(tableID, iID)

		' Nothing is passed as prior data because an insert has no earlier values.
		objectsBal.InsertObjectRecordFieldHistories(recordfieldvalues, Nothing)
		' True marks this access entry as belonging to an insert; the update passes False.
		Call objectsBal.InsertSystemJobRecordAccess(tableID, iID, True)

		' Success is judged only by whether a positive ID came back; the validation messages
		' are returned either way. For example, a failed validation gives False, its messages,
		' and 0.
		Return New ReturnItem(iID > 0, validationItem.GetMessages, iID)

	End Function
''' <summary>
''' This function updates a Announcement.
''' </summary>
''' <param name="transactionID">This is the Transaction_.ID from the Transacion_ table, which ties the database records from different tables being modified together '"underneath the hood."</param>
''' <param name="announcement">The Announcement object which specifies the field '"values in the database."</param>
''' <returns>ReturnItem</returns>
	Public Function UpdateAnnouncement(ByVal transactionID As Integer, ByVal announcement As Announcement) As ReturnItem
		Dim objectsBal As New Objects(_connectionString, _currentuserID)
		Dim tableID As Integer = objectsBal.GetIdByName("Announcement")
		' Read before the update, so it holds the values as they were before the change; later
		' it is passed with the new values to InsertObjectRecordFieldHistories.
		Dim recordobjectdata As List(Of Objects.RecordObjectData) = objectsBal.GetRecordObjectData(tableID, announcement.ID)
		Dim transactionDatasets As DataSet = objectsBal.InitiateTransactionProcess(transactionID, tableID, announcement.ID, Objects.ActionEvents.Update)
		' Unlike the insert, this sets isActive and lastModifiedDate, and leaves createdByID
		' unchanged.
		Dim strSQL As String = "Update [Announcement] Set name=@name,[description]=@description,ownerID=COALESCE(@ownerID,ownerID),lastModifiedByID=@lastModifiedByID,lastModifiedDate=@lastModifiedDate,[order]=@order,category=@category,startdate=@startdate,enddate=@enddate,ispublic=@ispublic,isActive=@isActive Where ID=@ID;"
		Dim iID As Integer = 0
		Dim validationItem As ReturnItem = Nothing
		_connection.Open()
		Try
		Dim cmd As SqlCommand = New SqlCommand(strSQL, _connection)
		cmd.CommandTimeout = _sqlCommandTimeout
		cmd.Parameters.Clear()
		cmd.Parameters.AddWithValue("@ID", announcement.ID)
		cmd.Parameters.AddWithValue("@name",announcement.Name)
		cmd.Parameters.AddWithValue("@description",announcement.Description)
		If announcement.OwnerID > 0 Then cmd.Parameters.AddWithValue("@ownerID",announcement.OwnerID) Else cmd.Parameters.Add("@ownerID", SqlDbType.Int).Value = DBNull.Value
		cmd.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
		' The modification time is stored in UTC.
		cmd.Parameters.AddWithValue("@lastModifiedDate", DateTime.UtcNow)
		cmd.Parameters.AddWithValue("@order",announcement.Order)
		cmd.Parameters.AddWithValue("@category",announcement.Category)

		If Not announcement.StartDate.Equals(New DateTime(1900, 1, 1)) Then
			cmd.Parameters.AddWithValue("@startdate", announcement.StartDate)
		Else
			cmd.Parameters.AddWithValue("@startdate", DBNull.Value)
		End If

		If Not announcement.EndDate.Equals(New DateTime(1900, 1, 1)) Then
			cmd.Parameters.AddWithValue("@enddate", announcement.EndDate)
		Else
			cmd.Parameters.AddWithValue("@enddate", DBNull.Value)
		End If

		' Converted to 1 or 0 here, while the insert passes the Boolean itself.
		cmd.Parameters.AddWithValue("@ispublic",IIf(announcement.IsPublic, 1, 0))
		cmd.Parameters.AddWithValue("@isActive", IIf(announcement.IsActive, 1, 0))
		validationItem = ValidateAnnouncement(announcement, Objects.ActionEvents.Update)
		' iID is set only when validation passes, so a rejected update returns 0 and False
		' even though the record exists.
		If validationItem.GetMessages.Count = 0 Then
			iID = announcement.ID
			cmd.ExecuteNonQuery()
		End If
		Finally
		_connection.Close()
		End Try

		Call objectsBal.EvaluateTransactionProcess(transactionID, tableID, announcement.ID, transactionDatasets)
		Dim recordfieldvalues As List(Of Objects.RecordFieldValue) = objectsBal.GetRecordFieldValue(tableID, iID)

		' The result of the history insert is kept in a variable but is not part of the value
		' returned.
		Dim returnItemVar As ReturnItem = objectsBal.InsertObjectRecordFieldHistories(recordfieldvalues, recordobjectdata)
		' False marks this access entry as belonging to an update.
		Call objectsBal.InsertSystemJobRecordAccess(tableID, iID, False)
		Return New ReturnItem(iID > 0, validationItem.GetMessages, iID)

	End Function
''' <summary>
''' This function deletes an Announcement.
''' </summary>
''' <param name="ID">The ID of the record to be deleted.</param>
''' <returns>ReturnItem</returns>
	Public Function DeleteAnnouncement(ByVal ID As Integer) As ReturnItem
		Dim _ids As New List(Of Integer)
		_ids.Add(ID)

		' Wraps the single ID in a list so one-record and many-record deletes share a single
		' code path.
		Return DeleteAnnouncements(_ids)
	End Function
''' <summary>
''' This function deletes multiple Announcements with 1 just transaction statement.
''' </summary>
''' <param name="IDs">The list of the ID's to be deleted.</param>
''' <returns>ReturnItem</returns>
	Public Function DeleteAnnouncements(ByVal IDs As List(Of Integer)) As ReturnItem
		Dim _returnValue As Boolean = True
		Dim _returnMessage As String = ""

		' An empty list makes no database call and reports success with an empty message.
		If IDs.Count > 0 Then
			Dim _IDs As New List(Of String)
			For Each ID As Integer In IDs
				' Each integer is converted implicitly to text so the IDs can be joined.
				_IDs.Add(ID)
			Next
			' Since every entry started as an Integer, the list holds only digits and commas;
			' for example, IDs 3 and 7 give "Delete From [Announcement] Where ID In (3,7);".
			Dim _sql As String = "Delete From [Announcement] Where ID In (" & String.Join(",", _IDs.ToArray) & ");"

			' This delete runs straight against the table, with no transaction, validation or
			' history calls, unlike the insert and update.
			Try
				_connection.Open()
				Dim _cmd As New SqlCommand(_sql, _connection)
				_cmd.CommandTimeout = _sqlCommandTimeout
				_cmd.ExecuteNonQuery()
				_connection.Close()

				_returnValue = True
			Catch ex As Exception
				' The full exception text, stack trace included, becomes the returned message;
				' the connection is closed only if it is still open.
				_returnMessage = ex.ToString
				If _connection.State = ConnectionState.Open Then _connection.Close()
				_returnValue = False
			End Try
		End If

		' Reports True unless the delete threw; an ID with no matching row still counts as
		' success.
		Return New ReturnItem(_returnValue, _returnMessage)
	End Function


#End Region

End Class
