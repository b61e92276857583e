Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports System.Web
Imports System.Web.Caching
Imports System.Data
Imports System.Data.sqlClient

Imports Core.Libraries

Public Class ReportViewChartFieldAssignments
    Inherits Libraries.BaseBal

#Region "Declarations"
    ''' <summary>
    ''' One connection object is reused by every method on this instance. Each method opens it and
    ''' closes it again, so two calls on the same instance must not run at the same time.
    ''' </summary>
    Private _connection As New SqlConnection
    Private _connectionString As String = ""
    Private _currentuserID As Integer = 0
    ''' <summary>
    ''' CommandTimeout is measured in seconds, so the default of 1200 lets each command run for up
    ''' to 20 minutes before it is cancelled.
    ''' </summary>
    Private _sqlCommandTimeout As Integer = 1200
    Private _administratorID As Integer = 1
    Private _guestuserID As Integer = 1
#End Region

#Region "Properties"
    Public Property SQLCommandTimeout() As Integer
        Get
            Return _sqlCommandTimeout
        End Get
        Set(value As Integer)
            _sqlCommandTimeout = value
        End Set
    End Property
    Public Property AdministratorID() As Integer
        Get
            Return _administratorID
        End Get
        Set(value As Integer)
            _administratorID = value
        End Set
    End Property
    Public Property GuestuserID() As Integer
        Get
            Return _guestuserID
        End Get
        Set(value As Integer)
            _guestuserID = value
        End Set
    End Property
#End Region

#Region "Construtors"
    ''' <summary>
    ''' The connection is built once here and kept for the life of the instance. The user ID is kept
    ''' so that every row this class writes is stamped with it in createdByID and lastModifiedByID.
    ''' </summary>
    Public Sub New(connectionString As String, currentuserID As Integer)
        _connection = New SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID
    End Sub
#End Region

#Region "Methods"

    ''' <summary>
    ''' Reads go through Objects.GetObjectRecords under the object name
    ''' "ReportViewChartFieldAssignment". The select list, filter, parameters, ordering and row
    ''' range are passed on unchanged.
    ''' </summary>
    Public Function GetReportViewChartFieldAssignments(Optional selectString As String = "*", Optional whereString As String = "", Optional whereParams As Hashtable = Nothing, Optional orderbystring As String = "", Optional startRowNumber As Integer = 0, Optional endRowNumber As Integer = 0) As DataTable
        Dim _objects As New Bals.Objects(_connectionString, _currentuserID)
        Return _objects.GetObjectRecords("ReportViewChartFieldAssignment", selectString, whereString, whereParams, orderbystring, startRowNumber, endRowNumber, "", "")
    End Function

    Public Function GetReportViewChartFieldAssignment(ID As Integer) As DataRow
        Dim conditions As New List(Of String)
        conditions.Add("ID=@ID")
        Dim whereParams As New Hashtable
        whereParams.Add("@ID", ID)
        Dim _reportviewchartfieldassignments As DataTable = GetReportViewChartFieldAssignments("*", String.Join(" And ", conditions.ToArray), whereParams)
        If _reportviewchartfieldassignments.Rows.Count > 0 Then
            Return _reportviewchartfieldassignments.Rows(0)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' A blank or whitespace-only GUID skips the query. The result is 0 when the GUID is blank or
    ''' has no match in the view, and the matching ID otherwise.
    ''' </summary>
    Public Function GetIdByGuID(guID As String) As Integer
        If Len(Trim(guID)) > 0 Then
            Dim sql As String = "Select id as myid From vwReportViewChartFieldAssignment Where guID=@guID;"
            Dim dt As New DataTable
            _connection.Open()
            Try
            Dim cmd As New SqlCommand(sql, _connection)
            cmd.CommandTimeout = _sqlCommandTimeout
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@guID", guID)
            Dim da As New SqlDataAdapter
            da.SelectCommand = cmd
            da.Fill(dt)
            Finally
            _connection.Close()
            End Try
            If dt.Rows.Count > 0 Then Return dt.Rows(0)("myid")
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Returns the new identity in the ReturnItem, and success is true only when that identity is
    ''' positive.
    ''' </summary>
    Public Function InsertReportViewChartFieldAssignment(reportviewchartID As Integer, reportviewfieldassignmentID As Integer, order As Integer) As Libraries.ReturnItem
        Dim _ID As Integer
        Dim sql As String = "Insert Into [ReportViewChartFieldAssignment] (createdByID,lastModifiedByID,reportviewchartID,reportviewfieldassignmentID,[order]) Values (@createdByID,@lastModifiedByID,@reportviewchartID,@reportviewfieldassignmentID,@order);"
        _connection.Open()
        Try
        Dim cmd As New SqlCommand(sql, _connection)
        cmd.CommandTimeout = _sqlCommandTimeout
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@createdByID", _currentuserID)
        cmd.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
        ' Zero or negative IDs and orders are stored as NULL rather than as the number. For
        ' example, an order of 0 writes NULL into [order].
        If reportviewchartID > 0 Then cmd.Parameters.AddWithValue("@reportviewchartID", reportviewchartID) Else cmd.Parameters.AddWithValue("@reportviewchartID", System.DBNull.Value)
        If reportviewfieldassignmentID > 0 Then cmd.Parameters.AddWithValue("@reportviewfieldassignmentID", reportviewfieldassignmentID) Else cmd.Parameters.AddWithValue("@reportviewfieldassignmentID", System.DBNull.Value)
        If order > 0 Then cmd.Parameters.AddWithValue("@order", order) Else cmd.Parameters.AddWithValue("@order", DBNull.Value)
        ' SCOPE_IDENTITY is appended to the same batch, so ExecuteScalar returns the ID generated
        ' by this insert. That numeric result is converted to Integer on assignment.
        cmd.CommandText &= "Select SCOPE_IDENTITY();"
        _ID = cmd.ExecuteScalar
        Finally
        _connection.Close()
        End Try
        Return New Libraries.ReturnItem((_ID > 0), "", _ID)
    End Function

    ''' <summary>
    ''' Every column is overwritten, so a caller changing one value must still pass the current
    ''' values for the others. Success is judged only by ID being positive, not by how many rows
    ''' changed.
    ''' </summary>
    Public Function UpdateReportViewChartFieldAssignment(ID As Integer, reportviewchartID As Integer, reportviewfieldassignmentID As Integer, order As Integer) As Libraries.ReturnItem
        Dim sql As String = "Update [ReportViewChartFieldAssignment] Set lastModifiedByID=@lastModifiedByID,lastModifiedDate=@lastModifiedDate,reportviewchartID=@reportviewchartID,reportviewfieldassignmentID=@reportviewfieldassignmentID,[order]=@order Where ID=@ID;"
        _connection.Open()
        Try
        Dim cmd As New SqlCommand(sql, _connection)
        cmd.CommandTimeout = _sqlCommandTimeout
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@ID", ID)
        cmd.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
        ' The modification time is stored in UTC, not server local time.
        cmd.Parameters.AddWithValue("@lastModifiedDate", DateTime.UtcNow)
        If reportviewchartID > 0 Then cmd.Parameters.AddWithValue("@reportviewchartID", reportviewchartID) Else cmd.Parameters.AddWithValue("@reportviewchartID", System.DBNull.Value)
        If reportviewfieldassignmentID > 0 Then cmd.Parameters.AddWithValue("@reportviewfieldassignmentID", reportviewfieldassignmentID) Else cmd.Parameters.AddWithValue("@reportviewfieldassignmentID", System.DBNull.Value)
        If order > 0 Then cmd.Parameters.AddWithValue("@order", order) Else cmd.Parameters.AddWithValue("@order", DBNull.Value)
        cmd.ExecuteNonQuery()
        Finally
        _connection.Close()
        End Try
        Return New Libraries.ReturnItem((ID > 0), "", ID)
    End Function

    ''' <summary>
    ''' Wraps the single ID in a list so that single and bulk deletes share one code path and the
    ''' same error reporting.
    ''' </summary>
    Function DeleteReportViewChartFieldAssignment(ID As Integer) As Libraries.ReturnItem
        Dim IDs As New List(Of Integer)
        IDs.Add(ID)
        Return DeleteReportViewChartFieldAssignments(IDs)
    End Function

    ''' <summary>
    ''' An empty list runs no SQL and still reports success with empty error text.
    ''' </summary>
    Function DeleteReportViewChartFieldAssignments(IDs As List(Of Integer)) As Libraries.ReturnItem
        Dim isSuccessful As Boolean = True
        Dim errorText As String = ""
        '-----------------------------------------------------------------------------------------
        If IDs.Count > 0 Then
            Dim strIDs As New List(Of String)
            For Each i As Integer In IDs
                strIDs.Add(i)
            Next
            ' The IDs are Integers, so the joined text holds only digits, minus signs and commas.
            ' For example, IDs 4, 9 and 12 give "Where ID In (4,9,12)".
            Dim sql As String = "Delete From [ReportViewChartFieldAssignment] Where ID In (" & String.Join(",", strIDs.ToArray) & ");"
            Try
                _connection.Open()
                Dim cmd As New SqlCommand(sql, _connection)
                cmd.CommandTimeout = _sqlCommandTimeout
                cmd.ExecuteNonQuery()
                _connection.Close()
                isSuccessful = True
            Catch ex As Exception
                errorText = ex.ToString
                If _connection.State = ConnectionState.Open Then _connection.Close()
                isSuccessful = False
            End Try
        End If
        Return New Libraries.ReturnItem(isSuccessful, errorText)
    End Function

#End Region

End Class
