Imports System.Data.SqlClient
Imports System.Net.Mail
Imports System.Web
Imports Core.Enums

''' <summary>
''' Query helpers for detail-view list button assignment rows: a general filtered fetch, a
''' single-row fetch by ID, and a lookup from guID to ID.
''' </summary>
Public Class DetailViewListButtonAssignments : Inherits Libraries.BaseBal
    Dim _connection As New SqlConnection
    Dim _connectionString As String = ""
    Dim _currentuserID As Integer = 0
    ''' <summary>
    ''' Command timeout in seconds for the GetIdByGuID query only (1200 seconds is twenty
    ''' minutes); queries passed to Objects do not use it.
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

    Public Function GetDetailViewListButtonAssignments(Optional ByVal selectString As String = "*", Optional ByVal whereString As String = "", Optional ByVal whereParams As Hashtable = Nothing, Optional ByVal orderbystring As String = "", Optional ByVal startRowNumber As Integer = 0, Optional ByVal endRowNumber As Integer = 0) As DataTable
        'create instance of the Objects Bals object
        Dim oObjects As New Objects(_connectionString, _currentuserID)

        'call the base get object records method
        Return oObjects.GetObjectRecords("DetailViewListButtonAssignment", selectString, whereString, whereParams, orderbystring, startRowNumber, endRowNumber, "", "")
    End Function

    Public Function GetDetailViewListButtonAssignment(ByVal ID As Integer) As DataRow
        'define return datatable
        Dim dt As DataTable

        'initalize where parameters
        Dim whereClauses As New List(Of String)
        ' Keeps the ID out of the filter text by binding it as @ID.
        whereClauses.Add("ID=@ID")
        Dim whereParams As New Hashtable
        whereParams.Add("@ID", ID)

        'retrieve the records as a data table
        dt = GetDetailViewListButtonAssignments("*", String.Join(" And ", whereClauses.ToArray), whereParams)

        'default return value
        If dt.Rows.Count > 0 Then
            ' Returns the first row only, even if more than one matches.
            Return dt.Rows(0)
        End If
        ' Nothing means no button assignment has this ID.
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns 0 for a Nothing, empty or whitespace-only guID without opening the connection,
    ''' and also returns 0 when vwDetailViewListButtonAssignment has no matching row; for
    ''' example, GetIdByGuID("  ") gives 0 immediately.
    ''' </summary>
    Public Function GetIdByGuID(ByVal guID As String) As Integer
        'return value from query
        If Len(Trim(guID)) > 0 Then

            'define query
            Dim sql As String = "Select id as myid From vwDetailViewListButtonAssignment Where guID=@guID;"

            'create instance of the connection and command object
            _connection.Open()
            ' Runs on the connection built in the constructor, which is opened just above and
            ' closed again after the fill.
            Dim myCommand As SqlClient.SqlCommand = New SqlClient.SqlCommand(sql, _connection)
            myCommand.CommandTimeout = _sqlCommandTimeout

            'add parameters
            myCommand.Parameters.Clear()
            ' The guID travels as a parameter, not as part of the SQL string.
            myCommand.Parameters.AddWithValue("@guID", guID)

            'create instance of the adapter and data table
            Dim dt As New DataTable
            Dim da As New SqlClient.SqlDataAdapter
            da.SelectCommand = myCommand
            ' Fill does not close a connection that was already open, so the explicit Close
            ' below is what releases it.
            Try
                da.Fill(dt)
            Finally
                'close connection
                _connection.Close()
            End Try

            'return id value
            If dt.Rows.Count > 0 Then
                ' The myid value is converted to the Integer return type.
                Return dt.Rows(0).Item("myid")
            End If
        End If
        Return 0
    End Function
End Class
