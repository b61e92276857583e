Imports Core.Libraries
Imports System.Data.SqlClient
''' <summary>
''' Lists and looks up ChartType records and defines the Types enumeration of chart kinds.
''' GetChartTypes delegates to Objects.GetObjectRecords, and GetChartType and GetSelectorChartTypes
''' build on it with an ID filter or an active-only filter ordered by the Order column. ChartType's
''' loading constructor depends on GetChartType. GetIdByGuID and GetDuplicateChartTypes query the
''' vwChartType view directly over the instance's connection, opening and closing it around one
''' command each.
''' </summary>
Public Class ChartTypes
    Inherits BaseBal
#Region "Properties"

#Region "Enums"
    ''' <summary>
    ''' Each member has an explicit value from 1 to 5, so reordering the names does not change the
    ''' stored numbers.
    ''' </summary>
    Public Enum Types
        PieChart = 1
        LineChart = 2
        ColumnChart = 3
        AreaChart = 4
        BarChart = 5
    End Enum

#End Region

    Private _connection As New SqlConnection
    Private _connectionString As String = ""
    Private _currentuserID As Integer = 0
    Private _sqlCommandTimeout As Integer = 1200
    Public Property SQLCommandTimeout() As Integer
        Get
            Return _sqlCommandTimeout
        End Get
        Set(ByVal value As Integer)
            _sqlCommandTimeout = value
        End Set
    End Property
    Private _administratorID As Integer = 1
    Private _guestuserID As Integer = 1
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

    Public Sub New(ByVal connectionString As String, ByVal currentuserID As Integer)
        _connection = New SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID
    End Sub

    Public Function GetChartTypes(
        Optional ByVal selectString As String = "*",
        Optional ByVal whereString As String = "",
        Optional ByVal whereParams As Hashtable = Nothing,
        Optional ByVal orderbystring As String = "",
        Optional ByVal startRowNumber As Integer = 0,
        Optional ByVal endRowNumber As Integer = 0
    ) As DataTable
        Dim objectsBal As New Objects(_connectionString, _currentuserID)
        ' Every read is routed through a fresh Objects helper with the object name "ChartType" and
        ' the caller's user ID.
        Return objectsBal.GetObjectRecords("ChartType", selectString, whereString, whereParams, orderbystring, startRowNumber, endRowNumber, "", "")
    End Function

    Public Function GetChartType(ByVal ID As Integer) As DataRow
        Dim t As New List(Of String)
        t.Add("ID=@ID")
        Dim w As New Hashtable
        w.Add("@ID", ID)
        ' Returns the first row matching @ID, or Nothing when none does, which ChartType.OnLoad
        ' treats as a missing record.
        Dim dt = GetChartTypes("*", String.Join(" And ", t.ToArray), w)
        If dt.Rows.Count > 0 Then
            Return dt.Rows(0)
        End If
        Return Nothing
    End Function

    Public Function GetSelectorChartTypes() As DataTable
        Dim t As New List(Of String)
        t.Add("isActive=@isActive")
        Dim w As New Hashtable
        w.Add("@isActive", 1)
        ' Order is a reserved word in SQL, so the column is bracketed. Active chart types come
        ' back sorted by that column.
        Return GetChartTypes("*", String.Join(" And ", t.ToArray), w, "[Order]")
    End Function

    Public Function GetIdByGuID(ByVal guID As String) As Integer
        ' Blank input returns 0 without opening the connection; 0 also means that no row has the
        ' given guID.
        If Len(Trim(guID)) > 0 Then
            Dim strSQL As String = "Select id as myid From vwChartType Where guID=@guID;"
            _connection.Open()
            Dim command As New SqlCommand(strSQL, _connection)
            command.CommandTimeout = _sqlCommandTimeout
            command.Parameters.Clear()
            command.Parameters.AddWithValue("@guID", guID)
            Dim dt As New DataTable
            Dim da As New SqlDataAdapter
            da.SelectCommand = command
            Try
                da.Fill(dt)
            Finally
                _connection.Close()
            End Try
            If dt.Rows.Count > 0 Then
                Return CType(dt.Rows(0)("myid"), Integer)
            End If
        End If
        Return 0
    End Function

    Public Function GetDuplicateChartTypes(
        ByVal id As Integer, ByVal name As String
    ) As DataTable
        ' Excluding the record's own id lets an update keep its name. Passing 0 as the id checks a
        ' new name against every row.
        Dim strSQL As String = "Select * From vwChartType Where id<>@id And name=@name;"
        _connection.Open()
        Dim command As New SqlCommand(strSQL, _connection)
        command.CommandTimeout = _sqlCommandTimeout
        command.Parameters.Clear()
        command.Parameters.AddWithValue("@id", id)
        command.Parameters.AddWithValue("@name", name)
        Dim dt As New DataTable
        Dim da As New SqlDataAdapter
        da.SelectCommand = command
        Try
            da.Fill(dt)
        Finally
            _connection.Close()
        End Try
        Return dt
    End Function

End Class
