Imports System.Data.SqlClient
Imports System.Net.Mail
Imports System.Web
Imports Core.Enums

''' <summary>
''' Query helpers for detail-view list assignment rows. DetailViewListAssignment calls
''' GetDetailViewListAssignment to load a single record, and GetIdByGuID turns a guID string
''' into the numeric ID.
''' </summary>
Public Class DetailViewListAssignments : Inherits Libraries.BaseBal
    Dim _connection As New SqlConnection
    Dim _connectionString As String = ""
    Dim _currentuserID As Integer = 0
    ''' <summary>
    ''' Command timeout in seconds (1200 seconds is twenty minutes); it applies only to the
    ''' command built in GetIdByGuID, not to queries run through Objects.
    ''' </summary>
    Dim _sqlCommandTimeout As Integer = 1200
    Dim _administratorID As Integer = 1
    Dim _guestuserID As Integer = 1

    'public properties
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

    Public Sub New(ByVal connectionString As String, ByVal currentuserID As Integer)
        'initialize main properties
        _connection = New SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID
    End Sub

    Public Function GetDetailViewListAssignments(Optional ByVal selectString As String = "*", Optional ByVal whereString As String = "", Optional ByVal whereParams As Hashtable = Nothing, Optional ByVal orderbystring As String = "", Optional ByVal startRowNumber As Integer = 0, Optional ByVal endRowNumber As Integer = 0) As DataTable
        'create instance of the Objects Bals object
        Dim oObjects As New Objects(_connectionString, _currentuserID)

        'call the base get object records method
        Return oObjects.GetObjectRecords("DetailViewListAssignment", selectString, whereString, whereParams, orderbystring, startRowNumber, endRowNumber, "", "")
    End Function

    Public Function GetDetailViewListAssignment(ByVal ID As Integer) As DataRow
        'define return datatable
        Dim dt As DataTable

        'initalize where parameters
        Dim whereClauses As New List(Of String)
        ' The ID goes in as the @ID parameter rather than being concatenated into the filter
        ' text.
        whereClauses.Add("ID=@ID")
        Dim whereParams As New Hashtable
        whereParams.Add("@ID", ID)

        'retrieve the records as a data table
        dt = GetDetailViewListAssignments("*", String.Join(" And ", whereClauses.ToArray), whereParams)

        'default return value
        If dt.Rows.Count > 0 Then
            ' Only the first row is returned, even if several match.
            Return dt.Rows(0)
        End If
        ' Nothing tells the caller that no row matched; OnLoad turns this into ID 0.
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns 0 for a Nothing, empty or whitespace-only guID without touching the database,
    ''' and also returns 0 when vwDetailViewListAssignment has no row with that guID.
    ''' </summary>
    Public Function GetIdByGuID(ByVal guID As String) As Integer
        'return value from query
        If Len(Trim(guID)) > 0 Then

            'define query
            Dim sql As String = "Select id as myid From vwDetailViewListAssignment Where guID=@guID;"

            'create instance of the connection and command object
            _connection.Open()
            ' Uses the connection built in the constructor, opened just above and closed after
            ' the fill, so the instance holds no open connection between calls.
            Dim myCommand As SqlClient.SqlCommand = New SqlClient.SqlCommand(sql, _connection)
            myCommand.CommandTimeout = _sqlCommandTimeout

            'add parameters
            myCommand.Parameters.Clear()
            ' The guID is sent as a parameter value, not spliced into the SQL text.
            myCommand.Parameters.AddWithValue("@guID", guID)

            'create instance of the adapter and data table
            Dim dt As New DataTable
            Dim da As New SqlClient.SqlDataAdapter
            da.SelectCommand = myCommand
            ' Fill leaves an already-open connection open, which is why it is closed
            ' explicitly below.
            Try
                da.Fill(dt)
            Finally
                'close connection
                _connection.Close()
            End Try

            'return id value
            If dt.Rows.Count > 0 Then
                ' The myid value is converted to Integer on return.
                Return dt.Rows(0).Item("myid")
            End If
        End If
        Return 0
    End Function
End Class
