Imports Core.Libraries
Imports System.Data.SqlClient

Public Class CriteriaOperators : Inherits BaseBal
#Region "Properties"
    ''' <summary>
    ''' Opened and closed by GetIdByGuID and GetDuplicateCriteriaOperators around each query.
    ''' Overlapping calls on one instance would fail when Open finds it already open.
    ''' </summary>
    Private _connection As New SqlConnection()
    Private _connectionString As String = ""
    Private _currentuserID As Integer = 0

    ''' <summary>
    ''' Seconds. It is applied to the two commands built in this class, not to calls through
    ''' Objects.
    ''' </summary>
    Private _sqlCommandTimeout As Integer = 1200
    '20 minuten / 1200 seconden
    Public Property SQLCommandTimeout As Integer
        Get
            Return _sqlCommandTimeout
        End Get
        Set(ByVal value As Integer)
            _sqlCommandTimeout = value
        End Set
    End Property
    Private _administratorID As Integer = 1
    Public Property AdministratorID As Integer
        Get
            Return _administratorID
        End Get
        Set(ByVal value As Integer)
            _administratorID = value
        End Set
    End Property

    Private _guestuserID As Integer = 1
    Public Property GuestuserID As Integer
        Get
            Return _guestuserID
        End Get
        Set(ByVal value As Integer)
            _guestuserID = value
        End Set
    End Property
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Stores the connection settings only. Nothing is read until a query method is called.
    ''' </summary>
    Sub New(ByVal connectionString As String, ByVal currentuserID As Integer)
        Me._connection = New SqlConnection(connectionString)
        Me._connectionString = connectionString
        Me._currentuserID = currentuserID
    End Sub
#End Region

#Region "Queries"
    'Een collectie van CriteriaOperators ophalen
    Public Function GetCriteriaOperators(Optional selectString As String = "*", Optional whereString As String = "", Optional whereParams As Hashtable = Nothing, Optional orderbystring As String = "", Optional startRowNumber As Integer = 0, Optional endRowNumber As Integer = 0) As DataTable
        ' Forwards everything to the shared reader under the record type "CriteriaOperator".
        Dim _objectsBal As New Bals.Objects(Me._connectionString, Me._currentuserID)
        Return _objectsBal.GetObjectRecords("CriteriaOperator", selectString, whereString, whereParams, orderbystring, startRowNumber, endRowNumber, "", "")
    End Function

    'Een enkele CriteriaOperator ophalen
    Public Function GetCriteriaOperator(ByVal ID As Integer) As DataRow
        ' Yields the condition "ID=@ID", with the ID bound as a parameter.
        Dim whereString As New List(Of String)
        whereString.Add("ID=@ID")
        Dim whereParams As New Hashtable
        whereParams.Add("@ID", ID)
        Dim CriteriaOperators As DataTable = Me.GetCriteriaOperators("*", String.Join(" And ", whereString.ToArray()), whereParams)
        ' Returns Nothing for an unknown ID, and only the first row if several match.
        If CriteriaOperators.Rows.Count > 0 Then
            Return CriteriaOperators.Rows(0)
        Else
            Return Nothing
        End If
    End Function
    'Selector van alle CriteriaOperators opvragen
    Public Function GetSelectorCriteriaOperators() As DataTable
        ' Limits the rows to those where isActive is 1.
        Dim whereString As New List(Of String)
        whereString.Add("isActive=@isActive")
        Dim whereParams As New Hashtable
        whereParams.Add("@isActive", 1)
        ' The brackets are needed because ORDER is a reserved word in T-SQL. Without them the
        ' column name would break the ORDER BY clause.
        Return Me.GetCriteriaOperators("*", String.Join(" And ", whereString.ToArray()), whereParams, "[order]")
    End Function
    'ID ophalen op basis van guID
    Public Function GetIdByGuID(ByVal guID As String) As Integer
        ' Blank or whitespace-only input gives 0 without a query.
        If Len(Trim(guID)) > 0 Then
            ' Reads the id under the alias myid so it can be taken from the result by name.
            Dim strSql As String = "Select id as myid From vwCriteriaOperator Where guID=@guID;"
            Me._connection.Open()
            Dim datatable As New DataTable
            Try
            Dim command As New SqlCommand(strSql, Me._connection)
            command.CommandTimeout = Me._sqlCommandTimeout
            command.Parameters.Clear()
            command.Parameters.AddWithValue("@guID", guID)
            Dim sqlDataAdapter As New SqlDataAdapter()
            sqlDataAdapter.SelectCommand = command
            sqlDataAdapter.Fill(datatable)
            ' Rows are already buffered in the DataTable, so closing before the check does not
            ' lose them.
            Finally
                Me._connection.Close()
            End Try
            If datatable.Rows.Count > 0 Then
                ' Returns the first match's id, converted implicitly to Integer.
                Return datatable.Rows(0)("myid")
            End If
        End If
        ' A result of 0 means either blank input or no row with that guID.
        Return 0
    End Function
    ''' <summary>
    ''' Lists the other operators that carry exactly this name, excluding the row with the given
    ''' id. For example, id 3 and name "equals" return all rows named "equals" except row 3. An
    ''' empty table means the name is unique.
    ''' </summary>
    Public Function GetDuplicateCriteriaOperators(ByVal id As Integer, ByVal name As String) As DataTable
        Dim strSql As String = "Select * From vwCriteriaOperator Where id<>@id And name=@name;"
        Me._connection.Open()
        Dim datatable As New DataTable
        Try
        Dim command As New SqlCommand(strSql, Me._connection)
        command.CommandTimeout = Me._sqlCommandTimeout
        command.Parameters.Clear()
        command.Parameters.AddWithValue("@id", id)
        command.Parameters.AddWithValue("@name", name)
        Dim sqlDataAdapter As New SqlDataAdapter()
        sqlDataAdapter.SelectCommand = command
        sqlDataAdapter.Fill(datatable)
        ' Closed before returning. The returned DataTable holds its own copy of the rows.
        Finally
            Me._connection.Close()
        End Try
        Return datatable
    End Function
#End Region

End Class
