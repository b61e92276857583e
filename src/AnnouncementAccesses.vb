#Region "Imports"
Imports System
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.SqlClient
Imports Core.Libraries
#End Region

''' <summary>
''' Reads AnnouncementAccess records: the list and single-row lookups go through a new Objects
''' bal on each call, while the GUID lookup runs its own query over the single connection this
''' instance holds.
''' </summary>
Public Class AnnouncementAccesses
	Inherits BaseBal

	#Region "Variables and Properties"
''' <summary>
''' Represents a connection to a SQL Server database.
''' </summary>
	Private _connection As New SqlConnection
	''' <summary>
	''' Kept alongside _connection so each call can build a fresh Objects bal against the same
	''' database and user.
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
	''' Applies only to commands this class builds itself, such as the GUID lookup; queries made
	''' through Objects are not given this value here.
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
		' Replaces the connection made by the field initializer. Each query opens and closes
		' this one connection, so calls on the same instance must not overlap.
		_connection = New SqlConnection(connectionString)
		_connectionString = connectionString
		_currentuserID = currentuserID
	End Sub

	#End Region

	#Region "Functions"
''' <summary>
''' This function gets a Datatable or array of AnnouncementAccesses
''' </summary>
''' <param name="selectString">Its a normal select string, where fields are seperated by commas. The default value is "*".</param>
''' <param name="whereString">Its the Where condition for the query. The default valut is "". Do not include the "Where" word. </param>
''' <param name="whereParams">The parameters that should be added to the where string.</param>
''' <param name="orderbystring">This would be the orderby string. The default value is "". Do not include the "Order by" word. </param>
''' <param name="startRowNumber">The start of the row. The default value is "0".</param>
''' <param name="endRowNumber">The end of the row. The default value is "0".</param>
''' <returns>DataTable</returns>
	Public Function GetAnnouncementAccesses(Optional ByVal selectString As String = "*", Optional ByVal whereString As String = "", Optional ByVal whereParams As Hashtable = Nothing, Optional ByVal orderbystring As String = "", Optional ByVal startRowNumber As Integer = 0, Optional ByVal endRowNumber As Integer = 0) As DataTable 
		Dim objectsBal As New Objects(_connectionString, _currentuserID)	
		' Both trailing arguments are passed empty, and a start and end row of 0 are forwarded
		' as given, so any paging is left to GetObjectRecords.
		Return objectsBal.GetObjectRecords("AnnouncementAccess", selectString, whereString, whereParams, orderbystring, startRowNumber, endRowNumber, "", "")
	End Function

	Public Function GetAnnouncementAccess(ByVal ID As Integer) As DataRow
		Dim items As DataTable
		Dim whereClauses As New List(Of String)
		' The ID is bound as @ID rather than placed in the SQL text; joining the one clause
		' with " And " yields just "ID=@ID".
		whereClauses.Add("ID=@ID")

		Dim whereParams As New Hashtable
		whereParams.Add("@ID", ID)

		items = GetAnnouncementAccesses("*", String.Join(" And ", whereClauses.ToArray), whereParams)
		' Returns the first matching row, or Nothing when no row has that ID, so callers must
		' check for Nothing.
		If items.Rows.Count > 0 Then
			Return items.Rows(0)
		Else
			Return Nothing
		End If
	End Function
''' <summary>
''' This function returns an ID related to the table.
''' </summary>
''' <param name="guID">The guID of the ID that you want to look up.</param>
''' <returns>int</returns>
	Public Function GetIdByGuID(ByVal guID As String) As Integer
		' A null, empty or blank guID skips the query and returns 0; Trim turns Nothing into
		' an empty string, so Len gives 0.
		If Len(Trim(guID)) > 0 Then
			Dim strSQL As String = "Select id as myid From vwAnnouncementAccess Where guID=@guID;"
			Dim resultTable As New DataTable
			_connection.Open()
			Try
			Dim cmd As SqlCommand = New SqlCommand(strSQL, _connection)
			cmd.CommandTimeout = _sqlCommandTimeout
			cmd.Parameters.Clear()
			cmd.Parameters.AddWithValue("@guID", guID)

			Dim adapter As New SqlDataAdapter
			adapter.SelectCommand = cmd
			' Fill runs the query on the connection that is already open and leaves it open,
			' so it is closed explicitly just after.
			adapter.Fill(resultTable)
			Finally
				_connection.Close()
			End Try

			If resultTable.Rows.Count > 0 Then
				' The myid value is converted implicitly to Integer on return; if several rows
				' share the guID, the first row returned wins.
				Return resultTable.Rows(0)("myid")
			End If
		End If

		' Reached both for a blank guID and when nothing matches, so 0 means not found.
		Return 0
	End Function


#End Region

End Class
