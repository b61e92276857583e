Imports Core.Libraries
Imports System.Data.SqlClient

''' <summary>
''' Lists and looks up aggregate functions only; unlike the agent-type class it has no validate,
''' insert, update or delete methods.
''' </summary>
Public Class AggregateFunctions
    Inherits BaseBal
	
	''' <summary>
	''' One connection is shared and opened and closed for each query, so calls that overlap on one
	''' instance would open a connection that is already open, which throws.
	''' </summary>
	Private _connection As New SqlConnection
    Private _connectionString As String = ""
    Private _currentuserID As Integer = 0
	
	''' <summary>
	''' Given in seconds and applied to the commands built in this class; listing through Objects
	''' does not use it.
	''' </summary>
	Private _sqlCommandTimeout As Integer = 1200
    Public Property SQLCommandTimeout() As Integer
        Get
            Return _sqlCommandTimeout
        End Get
        Set(value As Integer)
            _sqlCommandTimeout = value
        End Set
    End Property
	
	Private _administratorID As Integer = 1
    Public Property AdministratorID() As Integer
        Get
            Return _administratorID
        End Get
        Set(value As Integer)
            _administratorID = value
        End Set
    End Property

    Private _guestuserID As Integer = 1
    Public Property GuestuserID() As Integer
        Get
            Return _guestuserID
        End Get
        Set(value As Integer)
            _guestuserID = value
        End Set
    End Property

    Public Sub New(ByVal connectionString As String, ByVal currentuserID As Integer)
        _connection = New SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID
    End Sub

    ''' <summary>
    ''' Delegates to Objects.GetObjectRecords with the object name "AggregateFunction". Parameter
    ''' names in the where text must match the keys in whereParams.
    ''' </summary>
    Public Function GetAggregateFunctions(Optional ByVal selectString As String = "*", Optional ByVal whereString As String = "", Optional ByVal whereParams As Hashtable = Nothing, Optional ByVal orderbystring As String = "", Optional ByVal startRowNumber As Integer = 0, Optional ByVal endRowNumber As Integer = 0) As DataTable
		Dim bo As New Bals.Objects(_connectionString, _currentuserID)
        Return bo.GetObjectRecords("AggregateFunction", selectString, whereString, whereParams, orderbystring, startRowNumber, endRowNumber, "", "")
    End Function

    ''' <summary>
    ''' AggregateFunction.OnLoad uses this lookup. It returns Nothing when no row matches, which
    ''' makes that class set its ID to 0.
    ''' </summary>
    Public Function GetAggregateFunction(ByVal ID As Integer) As DataRow
		Dim dt As DataTable
		
		Dim whereStrings As New List(Of String)
        whereStrings.Add("ID=@ID")
		
		Dim whereParams As New Hashtable
        whereParams.Add("@ID", ID)
		
		' With a single clause, the joined where text is just "ID=@ID".
		dt = Me.GetAggregateFunctions("*", String.Join(" And ", whereStrings.ToArray), whereParams, "", 0, 0)
		
		If dt.Rows.Count > 0 Then
            Return dt.Rows(0)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Returns only rows with isActive=1, ordered by name.
    ''' </summary>
    Public Function GetSelectorAggregateFunctions() As DataTable
		Dim whereStrings As New List(Of String)
        whereStrings.Add("isActive=@isActive")
		
		Dim whereParams As New Hashtable
        whereParams.Add("@isActive", 1)
		
		Return Me.GetAggregateFunctions("*", String.Join(" And ", whereStrings.ToArray), whereParams, "name", 0, 0)
    End Function

    ''' <summary>
    ''' Returns 0 for a blank guID or for no match, because Nothing converts to 0 for an Integer; if
    ''' several rows match, the first wins.
    ''' </summary>
    Public Function GetIdByGuID(ByVal guID As String) As Integer
        If Len(Trim(guID)) > 0 Then
            Dim sql As String = "Select id as myid From vwAggregateFunction Where guID=@guID;"
            _connection.Open()
            Dim cmd As New SqlCommand(sql, _connection)
            cmd.CommandTimeout = _sqlCommandTimeout
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@guID", guID)
            Dim dt As New DataTable
            Dim da As New SqlDataAdapter
            da.SelectCommand = cmd
            Try
                da.Fill(dt)
            Finally
                _connection.Close()
            End Try

            If dt.Rows.Count > 0 Then
                Return CInt(dt.Rows(0)("myid"))
            End If
        End If

        Return Nothing
    End Function
	
    ''' <summary>
    ''' Returns rows with this name other than the one with this id. For example, id 4 and name
    ''' "Sum" return every Sum row except row 4, so an empty table means the name is unused
    ''' elsewhere.
    ''' </summary>
    Public Function GetDuplicateAggregateFunctions(ByVal id As Integer, ByVal name As String) As DataTable
		Dim sql As String
        sql = "Select * From vwAggregateFunction Where id<>@id And name=@name;"
        _connection.Open()
        Dim cmd As New SqlCommand(sql, _connection)
        cmd.CommandTimeout = _sqlCommandTimeout
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@id", id)
        cmd.Parameters.AddWithValue("@name", name)
        Dim dt As New DataTable
        Dim da As New SqlDataAdapter
        da.SelectCommand = cmd
        Try
            da.Fill(dt)
        Finally
            _connection.Close()
        End Try

        Return dt
    End Function
	
End Class
