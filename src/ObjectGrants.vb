Imports System.Data.SqlClient
Imports System.XML
Imports Core.Libraries
Public Class ObjectGrants
	Inherits BaseBal

#Region "Declarations"
	''' <summary>
	''' A single connection reused by every method and opened and closed per call, so one instance
	''' must not serve overlapping calls.
	''' </summary>
	Dim _connection As New SqlConnection
	Dim _connectionString As String = ""
	Dim _currentuserID As Integer = 0
	Dim _sqlCommandTimeout As Integer = 1200
	Public Property SQLCommandTimeout() As Integer
		Get
			Return _sqlCommandTimeout
		End Get
		Set(ByVal value As Integer)
			_sqlCommandTimeout = value
		End Set
	End Property
	Dim _administratorID As Integer = 1
	Public Property AdministratorID() As Integer
		Get
			Return _administratorID
		End Get
		Set(ByVal value As Integer)
			_administratorID = value
		End Set
	End Property
	Dim _guestuserID As Integer = 1
	Public Property GuestuserID() As Integer
		Get
			Return _guestuserID
		End Get
		Set(ByVal value As Integer)
			_guestuserID = value
		End Set
	End Property
#End Region

#Region "Constructor"
	''' <summary>
	''' The user ID given here is written as creator and last modifier on every insert and update.
	''' </summary>
	Public Sub New(ByVal connectionString As String, ByVal currentuserID As Integer)
		_connection = New SqlConnection(connectionString)
		_connectionString = connectionString
		_currentuserID = currentuserID
	End Sub
#End Region

#Region "Public Properties"
#End Region

#Region "Methods"
	''' <summary>
	''' Passes the query to Objects.GetObjectRecords for the "ObjectGrant" record type, with filter,
	''' parameters, ordering and row window unchanged.
	''' </summary>
	Public Function GetObjectGrants(Optional ByVal selectString As String = "*", Optional ByVal whereString As String = "", Optional ByVal whereParams As Hashtable = Nothing, Optional ByVal orderbystring As String = "", Optional ByVal startRowNumber As Integer = 0, Optional ByVal endRowNumber As Integer = 0) As DataTable
		Dim objectsBal As New Bals.Objects(_connectionString, _currentuserID)
		Return objectsBal.GetObjectRecords("ObjectGrant", selectString, whereString, whereParams, orderbystring, startRowNumber, endRowNumber, "", "")
	End Function
	Public Function GetObjectGrant(ByVal ID As Integer) As DataRow
		Dim whereParams As Hashtable
		Dim wheres As New List(Of String)
		wheres.Add("ID=@ID")
		whereParams = New Hashtable
		whereParams.Add("@ID", ID)
		Dim dataTable As DataTable = GetObjectGrants("*", String.Join(" And ", wheres.ToArray), whereParams, "", 0, 0)
		If dataTable.Rows.Count > 0 Then
			Return dataTable.Rows(0)
		Else
			Return Nothing
		End If
	End Function
	''' <summary>
	''' A blank or whitespace-only guID returns 0 without querying, and an unmatched guID also
	''' returns 0.
	''' </summary>
	Public Function GetIdByGuID(ByVal guID As String) As Integer
		If Len(Trim(guID)) > 0 Then
			Dim sSql As String = "Select id as myid From vwObjectGrant Where guID=@guID;"
			_connection.Open()
			Try
			Dim sqlCommand As New SqlCommand(sSql, _connection)
			sqlCommand.CommandTimeout = _sqlCommandTimeout
			sqlCommand.Parameters.Clear()
			sqlCommand.Parameters.AddWithValue("@guID", guID)
			Dim dt As New DataTable
			Dim sda As New SqlDataAdapter
			sda.SelectCommand = sqlCommand
			sda.Fill(dt)
			If dt.Rows.Count > 0 Then Return dt.Rows(0).Item("myid")
			Finally
			_connection.Close()
			End Try
		End If
		Return 0
	End Function
	''' <summary>
	''' Stores one grant row for a record type and user type, saving each permission flag as 1 or 0.
	''' </summary>
	Public Function InsertObjectGrant(ByVal objectID As Integer, ByVal usertypeID As Integer, ByVal create As Boolean, ByVal read As Boolean, ByVal update As Boolean, ByVal delete As Boolean) As Libraries.ReturnItem
		Dim sSql As String = "Insert Into [ObjectGrant] (createdByID,lastModifiedByID,objectID,usertypeID,[create],[read],[update],[delete])" _
		& " Values (@createdByID,@lastModifiedByID,@objectID,@usertypeID,@create,@read,@update,@delete);"
		_connection.Open()
		Try
		Dim sqlCommand As New SqlCommand(sSql, _connection)
		sqlCommand.CommandTimeout = _sqlCommandTimeout
		sqlCommand.Parameters.Clear()
		sqlCommand.Parameters.AddWithValue("@createdByID", _currentuserID)
		sqlCommand.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
		' IDs of zero or less become NULL, so a grant can be saved without a record type or user
		' type.
		If objectID > 0 Then sqlCommand.Parameters.AddWithValue("@objectID", objectID) Else sqlCommand.Parameters.AddWithValue("@objectID", DBNull.Value)
		If usertypeID > 0 Then sqlCommand.Parameters.AddWithValue("@usertypeID", usertypeID) Else sqlCommand.Parameters.AddWithValue("@usertypeID", DBNull.Value)
		sqlCommand.Parameters.AddWithValue("@create", IIf(create, 1, 0))
		sqlCommand.Parameters.AddWithValue("@read", IIf(read, 1, 0))
		sqlCommand.Parameters.AddWithValue("@update", IIf(update, 1, 0))
		sqlCommand.Parameters.AddWithValue("@delete", IIf(delete, 1, 0))
		' Runs in the same batch as the insert, so SCOPE_IDENTITY yields this row's identity and
		' ExecuteScalar returns it.
		sqlCommand.CommandText &= "Select SCOPE_IDENTITY();"
		Dim myID As Integer = sqlCommand.ExecuteScalar
		' Success means a positive identity came back.
		Return New ReturnItem(myID > 0, "", myID)
		Finally
		_connection.Close()
		End Try
	End Function
	''' <summary>
	''' Rewrites every column of the grant, so callers must pass all four flags, not only the ones
	''' that changed.
	''' </summary>
	Public Function UpdateObjectGrant(ByVal ID As Integer, ByVal objectID As Integer, ByVal usertypeID As Integer, ByVal create As Boolean, ByVal read As Boolean, ByVal update As Boolean, ByVal delete As Boolean) As Libraries.ReturnItem
		Dim sSql As String = "Update [ObjectGrant] Set lastModifiedByID=@lastModifiedByID,lastModifiedDate=@lastModifiedDate,objectID=@objectID,usertypeID=@usertypeID,[create]=@create,[read]=@read,[update]=@update,[delete]=@delete Where ID=@ID;"
		_connection.Open()
		Try
		Dim sqlCommand As New SqlCommand(sSql, _connection)
		sqlCommand.CommandTimeout = _sqlCommandTimeout
		sqlCommand.Parameters.Clear()
		sqlCommand.Parameters.AddWithValue("@ID", ID)
		sqlCommand.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
		sqlCommand.Parameters.AddWithValue("@lastModifiedDate", Date.UtcNow)
		If objectID > 0 Then sqlCommand.Parameters.AddWithValue("@objectID", objectID) Else sqlCommand.Parameters.AddWithValue("@objectID", DBNull.Value)
		If usertypeID > 0 Then sqlCommand.Parameters.AddWithValue("@usertypeID", usertypeID) Else sqlCommand.Parameters.AddWithValue("@usertypeID", DBNull.Value)
		sqlCommand.Parameters.AddWithValue("@create", IIf(create, 1, 0))
		sqlCommand.Parameters.AddWithValue("@read", IIf(read, 1, 0))
		sqlCommand.Parameters.AddWithValue("@update", IIf(update, 1, 0))
		sqlCommand.Parameters.AddWithValue("@delete", IIf(delete, 1, 0))
		sqlCommand.ExecuteNonQuery()
		Finally
		_connection.Close()
		End Try
		' Success is judged by ID > 0 alone, not by the row count that ExecuteNonQuery returns.
		Return New ReturnItem(ID > 0, "", ID)
	End Function
	''' <summary>
	''' Wraps the ID in a one-item list so single and bulk deletes share one path.
	''' </summary>
	Public Function DeleteObjectGrant(ByVal ID As Integer) As Libraries.ReturnItem
		Dim IDs As New List(Of Integer)
		IDs.Add(ID)
		Return DeleteObjectGrants(IDs)
	End Function
	''' <summary>
	''' Deletes all given grants in one statement, e.g. IDs 3 and 7 give "Delete From [ObjectGrant]
	''' Where ID In (3,7);".
	''' </summary>
	Public Function DeleteObjectGrants(ByVal IDs As List(Of Integer)) As Libraries.ReturnItem
		Dim result As Boolean = True
		Dim returnString As String = ""
		' An empty list runs no query and returns success with an empty message.
		If IDs.Count > 0 Then
			Dim recordIDs As New List(Of String)
			For Each ID As Integer In IDs
				recordIDs.Add(CStr(ID))
			Next
			' The IDs are Integers converted to strings, so the IN list holds only numbers.
			Dim sSql As String = "Delete From [ObjectGrant] Where ID In (" & String.Join(",", recordIDs.ToArray) & ");"
			Try
				_connection.Open()
				Dim sqlCommand As New SqlCommand(sSql, _connection)
				sqlCommand.CommandTimeout = _sqlCommandTimeout
				sqlCommand.ExecuteNonQuery()
				_connection.Close()
				result = True
			Catch ex As Exception
				returnString = ex.ToString
				If _connection.State = ConnectionState.Open Then _connection.Close()
				result = False
			End Try
		End If
		Return New ReturnItem(result, returnString)
	End Function
#End Region

#Region "Enums"
	''' <summary>
	''' Names the four permission flags that each grant row stores.
	''' </summary>
	Enum Operations
		Create
		Read
		Update
		Delete
	End Enum
#End Region
End Class
