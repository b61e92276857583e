Imports Core.Libraries
Imports System.Data.SqlClient

''' <summary>
''' Reads CallCenterAccess records, either through the generic Objects record reader or by a direct
''' query on the vwCallCenterAccess view. GetCallCenterAccesses passes its column list, filter,
''' parameters, ordering and row range to Objects.GetObjectRecords, and GetCallCenterAccess narrows
''' that to one ID. GetIdByGuID instead uses the connection held by this instance. It opens and
''' closes that connection around a single parameterized query, so two such calls on one instance
''' must not overlap.
''' </summary>
Public Class CallCenterAccesses
    Inherits BaseBal
#Region "Properties"
    Private _connection As New SqlConnection
    Private _connectionString As String = ""
    Private _currentuserID As Integer = 0
    ''' <summary>
    ''' SqlCommand.CommandTimeout is in seconds, so direct queries may run up to twenty minutes by
    ''' default.
    ''' </summary>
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

    Public Function GetCallCenterAccesses(
        Optional ByVal selectString As String = "*",
        Optional ByVal whereString As String = "",
        Optional ByVal whereParams As Hashtable = Nothing,
        Optional ByVal orderbystring As String = "",
        Optional ByVal startRowNumber As Integer = 0,
        Optional ByVal endRowNumber As Integer = 0
    ) As DataTable
        ' A new Objects helper is built on every call from the stored string and user ID, which is
        ' why the constructor keeps both.
        Dim objectsBal As New Objects(_connectionString, _currentuserID)
        Return objectsBal.GetObjectRecords("CallCenterAccess", selectString, whereString, whereParams, orderbystring, startRowNumber, endRowNumber, "", "")

    End Function

    Public Function GetCallCenterAccess(ByVal ID As Integer) As DataRow
        Dim t As New List(Of String)
        t.Add("ID=@ID")
        Dim w As New Hashtable
        w.Add("@ID", ID)
        Dim dt = GetCallCenterAccesses("*", String.Join(" And ", t.ToArray), w)
        If dt.Rows.Count > 0 Then
            Return dt.Rows(0)
        End If
        Return Nothing
    End Function

    Public Function GetIdByGuID(ByVal guID As String) As Integer
        ' Empty or whitespace-only input skips the query and falls through to 0, the same value
        ' returned when no row matches.
        If Len(Trim(guID)) > 0 Then
            Dim strSQL As String = "Select id as myid From vwCallCenterAccess Where guID=@guID;"
            _connection.Open()
            Try
            Dim command As New SqlCommand(strSQL, _connection)
            command.CommandTimeout = _sqlCommandTimeout
            command.Parameters.Clear()
            command.Parameters.AddWithValue("@guID", guID)
            Dim dt As New DataTable
            Dim da As New SqlDataAdapter
            da.SelectCommand = command
            da.Fill(dt)
            If dt.Rows.Count > 0 Then
                Return CType(dt.Rows(0)("myid"), Integer)
            End If
            Finally
            _connection.Close()
            End Try
        End If
        Return 0
    End Function

End Class
