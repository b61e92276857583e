Imports System
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Linq
Imports System.Web
Imports System.Web.Caching
Imports System.Data
Imports System.Data.sqlclient
Imports System.Xml.XPath

Imports Core.Libraries
Imports Core
Imports Core.Bals.Objects

Public Class ReportViewCharts
    Inherits Libraries.BaseBal

#Region "Declarations"
    ''' <summary>
    ''' One connection object serves every method on this instance. Each method opens and closes it,
    ''' so calls on one instance must not overlap.
    ''' </summary>
    Private _connection As New SqlConnection
    Private _connectionString As String = ""
    Private _currentuserID As Integer = 0
    ''' <summary>
    ''' The timeout is in seconds, so 1200 allows each command up to 20 minutes.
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
    ''' The user ID kept here becomes the owner, creator and last modifier on inserts, and the last
    ''' modifier on updates.
    ''' </summary>
    Public Sub New(connectionString As String, currentuserID As Integer)
        _connection = New SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID
    End Sub
#End Region

#Region "Methods"

    ''' <summary>
    ''' Reads go through Objects.GetObjectRecords under the object name "ReportViewChart", passing
    ''' the filter, parameters, ordering and row range through unchanged.
    ''' </summary>
    Public Function GetReportViewCharts(Optional selectString As String = "*", Optional whereString As String = "", Optional whereParams As Hashtable = Nothing, Optional orderbystring As String = "", Optional startRowNumber As Integer = 0, Optional endRowNumber As Integer = 0) As DataTable
        Dim _objects As New Bals.Objects(_connectionString, _currentuserID)
        Return _objects.GetObjectRecords("ReportViewChart", selectString, whereString, whereParams, orderbystring, startRowNumber, endRowNumber, "", "")
    End Function

    ''' <summary>
    ''' Returns the first row matching the parameterized ID filter, or Nothing when there is none.
    ''' </summary>
    Public Function GetReportViewChart(ID As Integer) As DataRow
        Dim conditions As New List(Of String)
        conditions.Add("ID=@ID")
        Dim whereParams As New Hashtable
        whereParams.Add("@ID", ID)
        Dim _reportviewcharts As DataTable = GetReportViewCharts("*", String.Join(" And ", conditions.ToArray), whereParams)
        If _reportviewcharts.Rows.Count > 0 Then
            Return _reportviewcharts.Rows(0)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds the list used for choosing a chart: only rows whose isActive equals 1, sorted by
    ''' name.
    ''' </summary>
    Public Function GetSelectorReportViewCharts() As DataTable
        Dim conditions As New List(Of String)
        conditions.Add("isActive=@isActive")
        Dim whereParams As New Hashtable
        whereParams.Add("@isActive", 1)
        Return GetReportViewCharts("*", String.Join(" And ", conditions.ToArray), whereParams, "name")
    End Function

    ''' <summary>
    ''' A blank GUID returns 0 without querying. An unknown GUID also returns 0, and a found GUID
    ''' returns its ID.
    ''' </summary>
    Public Function GetIdByGuID(guID As String) As Integer
        If Len(Trim(guID)) > 0 Then
            Dim sql As String = "Select id as myid From vwReportViewChart Where guID=@guID;"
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
    Public Function GetDuplicateReportViewCharts(id As Integer, reportviewID As Integer, name As String) As DataTable
        Dim sql As String = "Select * From vwReportViewChart Where id<>@id And reportviewID=@reportviewID And name=@name;"
        Dim dt As New DataTable
        _connection.Open()
        Try
        Dim cmd As New SqlCommand(sql, _connection)
        cmd.CommandTimeout = _sqlCommandTimeout
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@id", id)
        cmd.Parameters.AddWithValue("@reportviewID", reportviewID)
        cmd.Parameters.AddWithValue("@name", name)
        Dim da As New SqlDataAdapter
        da.SelectCommand = cmd
        da.Fill(dt)
        Finally
        _connection.Close()
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Inserts the chart, then records field history for it. The owner, creator and last modifier
    ''' are always the current user, whatever the passed object holds.
    ''' </summary>
    Public Function InsertReportViewChart(reportviewchart As ReportViewChart) As Libraries.ReturnItem
        Dim _objects As New Bals.Objects(_connectionString, _currentuserID)
        ' The object ID for "ReportViewChart" is looked up first because the history step needs it
        ' to read the new row's field values.
        Dim _objectID As Integer = _objects.GetIdByName("ReportViewChart")
        Dim sql As String = "Insert Into [ReportViewChart] (name,[description],ownerID,createdByID,lastModifiedByID,[order],label,reportviewID,charttypeID) Values (@name,@description,@ownerID,@createdByID,@lastModifiedByID,@order,@label,@reportviewID,@charttypeID);"
        Dim reportviewchartID As Integer = 0
        _connection.Open()
        Try
        Dim cmd As New SqlCommand(sql, _connection)
        cmd.CommandTimeout = _sqlCommandTimeout
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@name", reportviewchart.Name)
        cmd.Parameters.AddWithValue("@description", reportviewchart.Description)
        cmd.Parameters.AddWithValue("@ownerID", _currentuserID)
        cmd.Parameters.AddWithValue("@createdByID", _currentuserID)
        cmd.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
        cmd.Parameters.AddWithValue("@order", reportviewchart.Order)
        cmd.Parameters.AddWithValue("@label", reportviewchart.Label)
        ' A report view or chart type of 0 or less is stored as NULL instead of as the number.
        If reportviewchart.ReportViewID > 0 Then cmd.Parameters.AddWithValue("@reportviewID", reportviewchart.ReportViewID) Else cmd.Parameters.AddWithValue("@reportviewID", DBNull.Value)
        If reportviewchart.ChartTypeID > 0 Then cmd.Parameters.AddWithValue("@charttypeID", reportviewchart.ChartTypeID) Else cmd.Parameters.AddWithValue("@charttypeID", DBNull.Value)
        ' Returning SCOPE_IDENTITY in the same batch gives the ID created by this insert and not
        ' one created elsewhere.
        cmd.CommandText &= "Select SCOPE_IDENTITY();"
        reportviewchartID = cmd.ExecuteScalar
        Finally
        _connection.Close()
        End Try
        ''------------------------------------------------------------------------------------------
        Dim fields As List(Of RecordFieldValue) = _objects.GetRecordFieldValue(_objectID, reportviewchartID)
        Dim response1 As Libraries.ReturnItem = _objects.InsertObjectRecordFieldHistories(fields, Nothing)
        ''------------------------------------------------------------------------------------------
        Return New Libraries.ReturnItem((reportviewchartID > 0), "", reportviewchartID)
    End Function

    ''' <summary>
    ''' Runs in three steps whose order matters: take a snapshot of the stored values, run the
    ''' UPDATE, then write history from the snapshot and the new values.
    ''' </summary>
    Public Function UpdateReportViewChart(reportviewchart As ReportViewChart) As Libraries.ReturnItem
        Dim _objects As New Bals.Objects(_connectionString, _currentuserID)
        Dim _objectID As Integer = _objects.GetIdByName("ReportViewChart")
        ''------------------------------------------------------------------------------------------
        Dim objectrecorddata As List(Of Objects.RecordObjectData) = _objects.GetRecordObjectData(_objectID, reportviewchart.ID)
        ''------------------------------------------------------------------------------------------
        Dim sql As String = "Update [ReportViewChart] Set name=@name,[description]=@description,ownerID=ISNULL(@ownerID,ownerID),lastModifiedByID=@lastModifiedByID,lastModifiedDate=@lastModifiedDate,[order]=@order,label=@label,reportviewID=@reportviewID,charttypeID=@charttypeID,isActive=@isActive Where ID=@ID;"
        _connection.Open()
        Try
        Dim cmd As New SqlCommand(sql, _connection)
        cmd.CommandTimeout = _sqlCommandTimeout
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@ID", reportviewchart.ID)
        cmd.Parameters.AddWithValue("@name", reportviewchart.Name)
        cmd.Parameters.AddWithValue("@description", reportviewchart.Description)
        If reportviewchart.OwnerID > 0 Then cmd.Parameters.AddWithValue("@ownerID", reportviewchart.OwnerID) Else cmd.Parameters.AddWithValue("@ownerID", DBNull.Value)
        cmd.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
        cmd.Parameters.AddWithValue("@lastModifiedDate", DateTime.UtcNow)
        cmd.Parameters.AddWithValue("@order", reportviewchart.Order)
        cmd.Parameters.AddWithValue("@label", reportviewchart.Label)
        If reportviewchart.ReportViewID > 0 Then cmd.Parameters.AddWithValue("@reportviewID", reportviewchart.ReportViewID) Else cmd.Parameters.AddWithValue("@reportviewID", DBNull.Value)
        If reportviewchart.ChartTypeID > 0 Then cmd.Parameters.AddWithValue("@charttypeID", reportviewchart.ChartTypeID) Else cmd.Parameters.AddWithValue("@charttypeID", DBNull.Value)
        ' The Boolean is written as 1 or 0, matching the isActive=1 filter used by
        ' GetSelectorReportViewCharts.
        cmd.Parameters.AddWithValue("@isActive", IIf(reportviewchart.IsActive = True, 1, 0))
        cmd.ExecuteNonQuery()
        Finally
        _connection.Close()
        End Try
        ''------------------------------------------------------------------------------------------
        Dim fields As List(Of RecordFieldValue) = _objects.GetRecordFieldValue(_objectID, reportviewchart.ID)
        Dim response1 As Libraries.ReturnItem = _objects.InsertObjectRecordFieldHistories(fields, objectrecorddata)
        ''------------------------------------------------------------------------------------------
        Return New Libraries.ReturnItem((reportviewchart.ID > 0), "", reportviewchart.ID)
    End Function

    ''' <summary>
    ''' The stored procedure spDeleteReportViewChart receives the chart ID and the current user.
    ''' Success means the scalar it returns is positive. If it returns no row, the result converts
    ''' to 0 and the delete reports failure.
    ''' </summary>
    Function DeleteReportViewChart(reportviewchartID As Integer) As Libraries.ReturnItem
        Dim sql As String = "spDeleteReportViewChart"
        Dim _ID As Integer = 0
        _connection.Open()
        Try
        Dim cmd As New SqlCommand(sql, _connection)
        cmd.CommandTimeout = _sqlCommandTimeout
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@reportviewchartID", reportviewchartID)
        cmd.Parameters.AddWithValue("@userID", _currentuserID)
        _ID = cmd.ExecuteScalar()
        Finally
        _connection.Close()
        End Try
        Return New Libraries.ReturnItem((_ID > 0), "", _ID)
    End Function
    ''' <summary>
    ''' Adds the given fields to a chart in one batch, with one INSERT statement per field. Errors
    ''' are returned in the ReturnItem rather than thrown.
    ''' </summary>
    Public Function InsertFields(reportviewchartID As Integer, fields As List(Of FieldAssignment)) As Libraries.ReturnItem
        Dim isSuccessful As Boolean = True
        Dim errorText As String = ""
        '------------------------------------------------------------------------------------------
        Dim hash As New Hashtable
        ' A Nothing or empty list runs no SQL and reports success.
        If Not (fields Is Nothing) AndAlso fields.Count > 0 Then
            Dim index As Integer = 0
            Dim sql As String = ""
            ' Each field gets its own numbered parameters. For example, two fields produce
            ' @reportviewfieldassignmentID1, @order1, @reportviewfieldassignmentID2 and @order2,
            ' while the chart and user parameters are shared by every statement.
            For Each item As FieldAssignment In fields
                index += 1
                ' The SELECT from vwReportViewFieldAssignment inserts nothing for an ID missing
                ' from that view. The Not In clause skips fields already assigned to this chart,
                ' so an existing assignment keeps its old order.
                sql &= "Insert Into [ReportViewChartFieldAssignment] (createdByID,lastModifiedByID,reportviewchartID,[order],reportviewfieldassignmentID) " &
                        "Select @createdByID,@lastModifiedByID,@reportviewchartID,@order" & index & ",ID From vwReportViewFieldAssignment " &
                        "Where ID In (@reportviewfieldassignmentID" & index & ") And ID Not In (Select reportviewfieldassignmentID From vwReportViewChartFieldAssignment Where reportviewchartID=@reportviewchartID);"
                hash.Add("@reportviewfieldassignmentID" & index, item.ReportViewFieldAssignmentID)
                ' The order is written as given, so an Order of 0 is stored as 0.
                ' InsertReportViewChartFieldAssignment would store NULL instead.
                hash.Add("@order" & index, item.Order)
            Next
            Try
                _connection.Open()
                Dim cmd As New SqlCommand(sql, _connection)
                cmd.CommandTimeout = _sqlCommandTimeout
                cmd.Parameters.Clear()
                If Not (hash Is Nothing) Then
                    ' The per-field parameters come from the hashtable. The shared chart and user
                    ' parameters are added after them, once for the whole batch.
                    For Each key As String In hash.Keys
                        cmd.Parameters.AddWithValue(key, hash(key))
                    Next
                End If
                cmd.Parameters.AddWithValue("@createdByID", _currentuserID)
                cmd.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
                cmd.Parameters.AddWithValue("@reportviewchartID", reportviewchartID)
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

    ''' <summary>
    ''' Removes every field assignment of the chart. Because InsertFields never changes fields
    ''' already assigned, running this first is what lets a new order or a removed field take
    ''' effect.
    ''' </summary>
    Public Function DeleteAllFelds(reportviewchartID As Integer) As Libraries.ReturnItem
        Dim isSuccessful As Boolean = True
        Dim errorText As String = ""
        '-----------------------------------------------------------------------------------------
        Dim sql As String = "Delete From [ReportViewChartFieldAssignment] Where reportviewchartID=@reportviewchartID;"
        Try
            _connection.Open()
            Dim cmd As New SqlCommand(sql, _connection)
            cmd.CommandTimeout = _sqlCommandTimeout
            cmd.Parameters.AddWithValue("@reportviewchartID", reportviewchartID)
            cmd.ExecuteNonQuery()
            _connection.Close()
            isSuccessful = True
        Catch ex As Exception
            errorText = ex.ToString
            If _connection.State = ConnectionState.Open Then _connection.Close()
            isSuccessful = False
        End Try
        Return New Libraries.ReturnItem(isSuccessful, errorText)
    End Function

#End Region

#Region "Sub Classes"
    ''' <summary>
    ''' Carries one field for InsertFields. Only ReportViewFieldAssignmentID and Order are read
    ''' there, and ID is not used.
    ''' </summary>
    Public Class FieldAssignment
#Region "Declarations"
        Private _ID As Integer = 0
        Private _reportViewFieldAssignmentID As Integer = 0
        Private _order As Integer = 0
#End Region

#Region "Properties"
        Public Property ID As Integer
            Get
                Return _ID
            End Get
            Set(value As Integer)
                _ID = value
            End Set
        End Property
        Public Property ReportViewFieldAssignmentID As Integer
            Get
                Return _reportViewFieldAssignmentID
            End Get
            Set(value As Integer)
                _reportViewFieldAssignmentID = value
            End Set
        End Property
        Public Property Order As Integer
            Get
                Return _order
            End Get
            Set(value As Integer)
                _order = value
            End Set
        End Property
#End Region

#Region "Constructors"
        Public Sub New()
        End Sub
        ''' <summary>
        ''' This constructor leaves Order at 0, and InsertFields stores that 0 as the order.
        ''' </summary>
        Public Sub New(ID As Integer, reportViewFieldAssignmentID As Integer)
            _ID = ID
            _reportViewFieldAssignmentID = reportViewFieldAssignmentID
        End Sub
#End Region


    End Class
#End Region

End Class
