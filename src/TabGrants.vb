Imports System.Data.SqlClient
Imports Core.Libraries


''' <summary>
''' Reads tab grant records. The list and single-row lookups go through the shared Objects
''' record query for "TabGrant". GetIdByGuID instead runs its own parameterised query against
''' vwTabGrant on the connection held by this instance. The timeout property applies only to
''' that direct query.
''' </summary>
Public Class TabGrants
    Inherits BaseBal

    ' Variables Declarations
#Region "Variable Declarations"
    Private _connection As New SqlClient.SqlConnection
    Private _connectionString As String = ""
    Private _currentuserID As Integer = 0
    ''' <summary>
    ''' CommandTimeout is in seconds, so the default allows 20 minutes.
    ''' </summary>
    Private _sqlCommandTimeout As Integer = 1200
    Private _administratorID As Integer = 1
    Private _guestuserID As Integer = 1
#End Region

#Region "Public Properties"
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

#Region "Constructor"
    Public Sub New(ByVal connectionString As String, ByVal currentuserID As Integer)
        _connection = New SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID
    End Sub
#End Region

    Public Function GetTabGrants(Optional ByVal selectString As String = "*", Optional ByVal whereString As String = "", Optional ByVal whereParams As Hashtable = Nothing, Optional ByVal orderbystring As String = "", Optional ByVal startRowNumber As Integer = 0, Optional ByVal endRowNumber As Integer = 0) As DataTable
        Dim objectsBal As New Objects(_connectionString, _currentuserID)
        Return objectsBal.GetObjectRecords("TabGrant", selectString, whereString, whereParams, orderbystring, startRowNumber, endRowNumber, "", "")
    End Function

    ''' <summary>
    ''' Returns the first row whose ID matches, or Nothing when none does.
    ''' </summary>
    Public Function GetTabGrant(ByVal ID As Integer) As DataRow
        Dim whereClauseString As New List(Of String)
        ' The clause list is joined with " And ", so with this single entry the filter is just
        ' "ID=@ID".
        whereClauseString.Add("ID=@ID")
        Dim whereParamsHash As New Hashtable
        whereParamsHash.Add("@ID", ID)

        Dim dt As DataTable = GetTabGrants("*", String.Join(" And ", whereClauseString.ToArray), whereParamsHash, "", 0, 0)

        If (dt.Rows.Count > 0) Then
            Return dt.Rows(0)
        Else
            Return Nothing
        End If
    End Function

    Public Function GetIdByGuID(ByVal guID As String) As Integer
        ' An empty or whitespace-only GUID returns 0 without touching the database.
        If (Len(Trim(guID)) > 0) Then
            Dim sqlQuery As String = "Select id as myid From vwTabGrant Where guID=@guID;"
            Dim dt As New DataTable()
            _connection.Open()
            Try
            Dim cmd As New SqlCommand(sqlQuery, _connection)
            cmd.CommandTimeout = _sqlCommandTimeout
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@guID", guID)
            Dim da As New SqlDataAdapter()
            da.SelectCommand = cmd
            ' Fill reads every match, but only the first row's ID is returned.
            da.Fill(dt)
            Finally
            _connection.Close()
            End Try

            If (dt.Rows.Count > 0) Then
                Return dt.Rows(0).Item("myid")
            End If
        End If
        ' 0 also means no row matched, so callers cannot tell a blank GUID from an unknown
        ' one.
        Return 0
    End Function
End Class
