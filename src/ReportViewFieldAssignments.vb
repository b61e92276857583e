Imports System
Imports System.Collections.Generic
Imports System.ComponentModel

Imports Core.Libraries

Imports System.Data
Imports System.Data.SqlClient

''' <summary>
''' Reads and writes rows of the ReportViewFieldAssignment table for one connection string and
''' current user. Reads go through the shared Objects record reader for the list and single-row
''' methods, the second built on the first. The GUID lookup instead queries
''' vwReportViewFieldAssignment directly. Writes build parameterised SQL, stamp the current user
''' as modifier (and as creator on insert), and turn ids or order values of 0 or below into
''' NULL. All direct queries share one SqlConnection field that each method opens and closes
''' itself, so calls on one instance must not overlap. Results come back as ReturnItem objects
''' carrying a success flag, error text and, for insert and single update, an id.
''' </summary>
Public Class ReportViewFieldAssignments
    Inherits BaseBal

#Region "Properties"

    ''' <summary>
    ''' Opened and closed by each direct-SQL method in turn; opening it while another call still
    ''' has it open throws, so one instance serves one call at a time.
    ''' </summary>
    Private _connection As New SqlConnection
    Private _connectionString As String = ""
    Private _currentuserID As Integer = 0
    ''' <summary>
    ''' CommandTimeout is in seconds, so the default allows twenty minutes per command.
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

#Region "Constructor"

    Public Sub New(ByVal connectionString As String, ByVal currentuserID As Integer)
        MyBase.New()
        _connection = New SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID
    End Sub

#End Region

#Region "GetReportViewFieldAssignments, GetReportViewFieldAssignment, GetIdByGuID"

    ''' <summary>
    ''' Passes every argument through to Objects.GetObjectRecords with the fixed object name
    ''' ReportViewFieldAssignment, so filtering, ordering and row ranges follow that method's
    ''' rules. Values referenced in whereString are expected as named parameters in whereParams.
    ''' </summary>
    Public Function GetReportViewFieldAssignments(Optional ByVal selectString As String = "*", Optional ByVal whereString As String = "", Optional ByVal whereParams As Hashtable = Nothing, Optional ByVal orderbystring As String = "", Optional ByVal startRowNumber As Integer = 0, Optional ByVal endRowNumber As Integer = 0) As DataTable
        Return (New Objects(_connectionString, _currentuserID)).GetObjectRecords("ReportViewFieldAssignment", selectString, whereString, whereParams, orderbystring, startRowNumber, endRowNumber, "", "")
    End Function

    Public Function GetReportViewFieldAssignment(ByVal ID As Integer) As DataRow
        ' Builds the filter as a list joined with And. With the single condition here the
        ' result is just ID=@ID, and the id travels as a parameter rather than as part of the
        ' text.
        Dim wherestrings As New List(Of String), whereparams As New Hashtable
        wherestrings.Add("ID=@ID")
        whereparams.Add("@ID", ID)

        Dim dtReportViewFieldAssignment As DataTable = GetReportViewFieldAssignments("*", String.Join(" And ", wherestrings.ToArray), whereparams)
        ' Returns the first matching row, or Nothing when none match, which callers must test
        ' before reading columns.
        If dtReportViewFieldAssignment.Rows.Count > 0 Then
            Return dtReportViewFieldAssignment.Rows(0)
        Else : Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Returns 0 for an empty or all-whitespace guID without touching the database, and also
    ''' when no row in vwReportViewFieldAssignment has that guID. With several matches, the id
    ''' of the first row returned wins.
    ''' </summary>
    Public Function GetIdByGuID(ByVal guID As String) As Integer
        If Len(Trim(guID)) > 0 Then
            Dim sSql As String = "Select id as myid From vwReportViewFieldAssignment Where guID=@guID;"
            _connection.Open()
            Dim command As New SqlCommand(sSql, _connection)
            command.CommandTimeout = _sqlCommandTimeout
            command.Parameters.Clear()
            command.Parameters.AddWithValue("@guID", guID)
            Dim dt As New DataTable
            ' The adapter fills from the already-open shared connection, so the explicit Close
            ' below is what returns it to the closed state the other methods expect.
            Try
                Dim da As New SqlDataAdapter : da.SelectCommand = command : da.Fill(dt)
            Finally
                _connection.Close()
            End Try
            If dt.Rows.Count > 0 Then
                Return CInt(dt.Rows(0).Item("myid"))
            End If
        End If
        Return 0
    End Function

#End Region

#Region "InsertReportViewFieldAssignment, UpdateReportViewFieldAssignment, UpdateReportViewFieldAssignments"

    ''' <summary>
    ''' Inserts one row and returns its new identity. reportviewID, fieldID and order of 0 or
    ''' less are stored as NULL, so order 0 becomes NULL while order 3 stays 3. The aggregate
    ''' function is given by name and stored as its aggregateFunctionID (NULL for an unknown
    ''' or empty name), and no date columns are set here.
    ''' </summary>
    Public Function InsertReportViewFieldAssignment(ByVal reportviewID As Integer, ByVal fieldID As Integer, ByVal order As Integer, ByVal aggregateFunction As String, ByVal [alias] As String, ByVal showInnerChart As Boolean) As ReturnItem
        Dim sSql As String = "Insert Into [ReportViewFieldAssignment] (createdByID,lastModifiedByID,reportviewID,fieldID,[order],aggregateFunctionID,[alias],showInnerChart) Values (@createdByID,@lastModifiedByID,@reportviewID,@fieldID,@order,(Select ID From [AggregateFunction] Where name=@aggregateFunction),@alias,@showInnerChart);"
        _connection.Open()
        Dim command As New SqlCommand(sSql, _connection)
        command.CommandTimeout = _sqlCommandTimeout
        command.Parameters.Clear()
        command.Parameters.AddWithValue("@createdByID", _currentuserID)
        command.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)

        If reportviewID > 0 Then
            command.Parameters.AddWithValue("@reportviewID", reportviewID)
        Else : command.Parameters.AddWithValue("@reportviewID", DBNull.Value)
        End If

        If fieldID > 0 Then
            command.Parameters.AddWithValue("@fieldID", fieldID)
        Else : command.Parameters.AddWithValue("@fieldID", DBNull.Value)
        End If

        If order > 0 Then
            command.Parameters.AddWithValue("@order", order)
        Else : command.Parameters.AddWithValue("@order", DBNull.Value)
        End If

        command.Parameters.AddWithValue("@aggregateFunction", aggregateFunction)

        command.Parameters.AddWithValue("@alias", [alias])

        ' The flag is sent as 1 or 0, so the column receives an integer either way.
        command.Parameters.AddWithValue("@showInnerChart", IIf(showInnerChart, 1, 0))

        ' Appending SELECT SCOPE_IDENTITY() to the same batch returns the identity generated
        ' by this insert in this scope, which is read back through ExecuteScalar.
        command.CommandText += "Select SCOPE_IDENTITY();"
        Dim retVal As Integer
        Try
            retVal = CInt(command.ExecuteScalar)
        Finally
            _connection.Close()
        End Try
        ' Success means a positive identity came back; the new id is carried in the
        ' ReturnItem.
        Return New ReturnItem((retVal > 0), "", retVal)
    End Function

    ''' <summary>
    ''' Overwrites every editable column of row ID with the given values and stamps the current
    ''' user and UTC time as last modifier. Ids and order of 0 or less become NULL, but
    ''' aggregateFunctionID is written as given, so 0 is stored as 0.
    ''' </summary>
    Public Function UpdateReportViewFieldAssignment(ByVal ID As Integer, ByVal reportviewID As Integer, ByVal fieldID As Integer, ByVal order As Integer, ByVal aggregateFunctionID As Integer, ByVal [alias] As String, ByVal showInnerChart As Boolean) As ReturnItem
        Dim sSql As String = "Update [ReportViewFieldAssignment] Set lastModifiedByID=@lastModifiedByID,lastModifiedDate=@lastModifiedDate,reportviewID=@reportviewID,fieldID=@fieldID,[order]=@order,aggregateFunctionID=@aggregateFunctionID,[alias]=@alias,showInnerChart=@showInnerChart Where ID=@ID;"
        _connection.Open()
        Dim command As New SqlCommand(sSql, _connection)
        command.CommandTimeout = _sqlCommandTimeout
        command.Parameters.Clear()
        command.Parameters.AddWithValue("@ID", ID)
        command.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
        command.Parameters.AddWithValue("@lastModifiedDate", Date.UtcNow)

        If reportviewID > 0 Then
            command.Parameters.AddWithValue("@reportviewID", reportviewID)
        Else : command.Parameters.AddWithValue("@reportviewID", DBNull.Value)
        End If

        If fieldID > 0 Then
            command.Parameters.AddWithValue("@fieldID", fieldID)
        Else : command.Parameters.AddWithValue("@fieldID", DBNull.Value)
        End If

        If order > 0 Then
            command.Parameters.AddWithValue("@order", order)
        Else : command.Parameters.AddWithValue("@order", DBNull.Value)
        End If

        command.Parameters.AddWithValue("@aggregateFunctionID", aggregateFunctionID)

        command.Parameters.AddWithValue("@alias", [alias])

        command.Parameters.AddWithValue("@showInnerChart", IIf(showInnerChart, 1, 0))

        Try
            command.ExecuteNonQuery()
        Finally
            _connection.Close()
        End Try

        ' Success depends only on ID being above 0, not on whether a row matched; an ID of 7
        ' with no such row still reports success with 7.
        Return New ReturnItem((ID > 0), "", ID)
    End Function

    ''' <summary>
    ''' Writes a whole list of objects in one round trip, one UPDATE per item, and also writes
    ''' name and description, which the single update leaves alone. Unlike the single update, an
    ''' aggregateFunctionID of 0 or less becomes NULL here.
    ''' </summary>
    Public Function UpdateReportViewFieldAssignments(ByVal reportviewfieldassignments As List(Of ReportViewFieldAssignment)) As ReturnItem
        Dim sSql As String = ""

        Dim isSuccess As Boolean = True
        Dim errorMessage As String = ""

        'Build sSql, adding parameters as we go
        Dim command As New SqlCommand
        command.Connection = _connection
        command.CommandTimeout = _sqlCommandTimeout
        command.Parameters.Clear()
        ' index numbers each item's parameter names from 1, so the second item uses @ID2,
        ' @name2 and so on, which keeps every name unique within the one batch.
        Dim index As Integer = 0
        For Each reportviewfieldassignment As ReportViewFieldAssignment In reportviewfieldassignments
            index += 1
            ' Each item adds eleven parameters and SQL Server accepts at most 2100 per
            ' request, so a list of more than 190 items fails and is reported through the
            ' Catch below.
            sSql += "Update [ReportViewFieldAssignment] Set name=@name" & index & ",[description]=@description" & index & ",lastModifiedByID=@lastModifiedByID" & index & ",lastModifiedDate=@lastModifiedDate" & index & ",reportviewID=@reportviewID" & index & ",fieldID=@fieldID" & index & ",aggregateFunctionID=@aggregateFunctionID" & index & ",[alias]=@alias" & index & ",[order]=@order" & index & ",showInnerChart=@showInnerChart" & index & " Where ID=@ID" & index & ";"
            command.Parameters.AddWithValue("@ID" & index, reportviewfieldassignment.ID)
            command.Parameters.AddWithValue("@name" & index, reportviewfieldassignment.Name)
            command.Parameters.AddWithValue("@description" & index, reportviewfieldassignment.Description)
            command.Parameters.AddWithValue("@lastModifiedByID" & index, _currentuserID)
            ' Each item takes its own UtcNow, so timestamps within one call may differ
            ' slightly.
            command.Parameters.AddWithValue("@lastModifiedDate" & index, Date.UtcNow)
            If reportviewfieldassignment.ReportViewID > 0 Then
                command.Parameters.AddWithValue("@reportviewID" & index, reportviewfieldassignment.ReportViewID)
            Else : command.Parameters.AddWithValue("@reportviewID" & index, DBNull.Value)
            End If
            If reportviewfieldassignment.FieldID > 0 Then
                command.Parameters.AddWithValue("@fieldID" & index, reportviewfieldassignment.FieldID)
            Else : command.Parameters.AddWithValue("@fieldID" & index, DBNull.Value)
            End If
            If reportviewfieldassignment.AggregateFunctionID > 0 Then
                command.Parameters.AddWithValue("@aggregateFunctionID" & index, reportviewfieldassignment.AggregateFunctionID)
            Else : command.Parameters.AddWithValue("@aggregateFunctionID" & index, DBNull.Value)
            End If
            If reportviewfieldassignment.Order > 0 Then
                command.Parameters.AddWithValue("@order" & index, reportviewfieldassignment.Order)
            Else : command.Parameters.AddWithValue("@order" & index, DBNull.Value)
            End If
            command.Parameters.AddWithValue("@alias" & index, reportviewfieldassignment.Alias)
            command.Parameters.AddWithValue("@showInnerChart" & index, IIf(reportviewfieldassignment.ShowInnerChart, 1, 0))
        Next
        ' An empty list leaves sSql empty, so nothing is sent and the method reports success
        ' with no message.
        If Len(Trim(sSql)) > 0 Then
            ' The batch runs without an explicit transaction, so statements that completed
            ' before a failing one are not undone here; the failure text goes into the
            ' ReturnItem instead of being thrown.
            Try
                _connection.Open()
                command.CommandText = sSql
                command.ExecuteNonQuery()
                _connection.Close()
                isSuccess = True
            Catch ex As Exception
                errorMessage = ex.ToString
                If _connection.State = ConnectionState.Open Then
                    _connection.Close()
                End If
                isSuccess = False
            End Try
        End If

        Return New ReturnItem(isSuccess, errorMessage)
    End Function

#End Region

#Region "DeleteReportViewFieldAssignment, DeleteReportViewFieldAssignments"

    ''' <summary>
    ''' Wraps the id in a one-item list so single and bulk deletes share one code path and one
    ''' result shape.
    ''' </summary>
    Public Function DeleteReportViewFieldAssignment(ByVal ID As Integer) As ReturnItem
        Dim IDs As New List(Of Integer)
        IDs.Add(ID)
        Return DeleteReportViewFieldAssignments(IDs)
    End Function

    ''' <summary>
    ''' Deletes every row whose ID is in the list with a single statement; for IDs 3 and 8 the
    ''' SQL is Delete From [ReportViewFieldAssignment] Where ID In (3,8);. The ids are integers,
    ''' so building them into the text adds only digits, minus signs and commas. Duplicates and
    ''' ids with no row still report success, and an empty list sends nothing and reports
    ''' success.
    ''' </summary>
    Public Function DeleteReportViewFieldAssignments(ByVal IDs As List(Of Integer)) As ReturnItem
        Dim isSuccess As Boolean = True
        Dim errorMessage As String = ""

        If IDs.Count > 0 Then
            Dim sList As New List(Of String)
            For Each ID As Integer In IDs
                sList.Add(CStr(ID))
            Next
            Dim sSql As String = "Delete From [ReportViewFieldAssignment] Where ID In (" & String.Join(",", sList.ToArray) & ");"
            Try
                _connection.Open()
                Dim command As New SqlCommand(sSql, _connection)
                command.CommandTimeout = _sqlCommandTimeout
                command.ExecuteNonQuery()
                _connection.Close()
                isSuccess = True
            Catch ex As Exception
                errorMessage = ex.ToString
                If _connection.State = ConnectionState.Open Then
                    _connection.Close()
                End If
                isSuccess = False
            End Try
        End If

        Return New ReturnItem(isSuccess, errorMessage)
    End Function

#End Region

End Class
