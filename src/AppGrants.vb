Imports Core.Libraries

''' <summary>
''' Reads application grant records. GetAppGrants and GetAppGrant go through
''' Objects.GetObjectRecords under the object name AppGrant. GetIdByGuID queries the vwAppGrant
''' view directly over the shared _connection, opening and closing it around the one command.
''' </summary>
Public Class AppGrants
	Inherits BaseBal

	#Region "Properties"
	Private _connection As New SqlClient.SqlConnection
	Private _connectionString As String = ""
	Private _currentuserID As Integer = 0
	''' <summary>
	''' Seconds before a direct command times out; only GetIdByGuID uses it, and calls through
	''' Objects do not receive it.
	''' </summary>
	Private _sqlCommandTimeout As Integer = 1200
	Private _administratorID As Integer = 1
	Private _guestuserID As Integer = 1
	Public Property SQLCommandTimeout() As Integer
	Get 
		Return _sqlCommandTimeout
	End Get
	Set(ByVal value As Integer)
		_sqlCommandTimeout = value
	End Set
	End Property
	Public Property AdministratorID() As Integer
	Get 
		Return _administratorID
	End Get
	Set(ByVal value As Integer)
		_administratorID = value
	End Set
	End Property
	Public Property GuestuserID() As Integer
		Get
			Return _guestuserID
		End Get
		Set(ByVal value As Integer)
			_guestuserID = value
		End Set
	End Property
	#End Region


#Region "Methods"

	Public Sub New(ByVal connectionString As String, ByVal currentuserID As Integer)
		_connection = New SqlClient.SqlConnection(connectionString)
		_connectionString = connectionString
		_currentuserID = currentuserID
	End Sub

	Public Function GetAppGrants(Optional ByVal selectString As String = "*", Optional ByVal whereString As String = "", Optional ByVal whereParams As Hashtable = Nothing, Optional ByVal orderbystring As String = "", Optional ByVal startRowNumber As Integer = 0, Optional ByVal endRowNumber As Integer = 0) As DataTable
		Dim objects As New Objects(_connectionString, _currentUserID)
		Return objects.GetObjectRecords("AppGrant", selectString, whereString, whereParams, orderbystring, startRowNumber, endRowNumber, "", "")
	End Function

	Public Function GetAppGrant(ByVal ID As Integer) As DataRow
		Dim filters As New List(Of String)
		filters.Add("ID=@ID")
		Dim whereParams As New Hashtable
		whereParams.Add("@ID", ID)
		Dim dt As DataTable = GetAppGrants("*", String.Join(" And ", filters.ToArray), whereParams)
		If dt.Rows.Count > 0 Then
			Return dt.Rows(0)
		Else
			Return Nothing
		End If
	End Function

	''' <summary>
	''' Returns Integer, so Return Nothing gives 0 both for a blank GUID and for a GUID with no
	''' match; callers should treat 0 as not found.
	''' </summary>
	Public Function GetIdByGuID(ByVal guID As String) As Integer
		If Len(Trim(guID)) > 0 Then
			Dim sql As String = "Select id as myid From vwAppGrant Where guID=@guID;"
			Dim dt As New DataTable
			_connection.Open()
			Try
				Dim command As New SqlClient.SqlCommand(sql, _connection)
				command.CommandTimeout = _sqlCommandTimeout
				command.Parameters.Clear()
				command.Parameters.AddWithValue("@guID", guID)
				Dim da As New SqlClient.SqlDataAdapter
				da.SelectCommand = command
				da.Fill(dt)
			Finally
				_connection.Close()
			End Try
			If dt.Rows.Count > 0 Then
				' If the GUID is not unique, the first row returned is used.
				Return dt.Rows(0)("myid")
			End If
		End If
		Return Nothing
	End Function

#End Region

End Class
