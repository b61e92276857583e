Imports System.Data.SqlClient

''' <summary>
''' Reads and writes saved report views and their child rows in SQL Server. Generic listing goes
''' to the Objects helper, and raw SQL goes through one connection held by each instance. Every
''' method that issues a command opens that shared connection, runs a parameterised command with
''' the configured timeout and closes it again, so calls on one instance must not overlap.
''' Inserts, updates and clones write the row first and then record field history through
''' Objects, and an insert also creates a linked Report. Group access and field assignments are
''' written as batched statements per view, and HasReportViewAccess combines a permission check
''' with owner, public and group filters over GetReportViews.
''' </summary>
Public Class ReportViews
    Inherits Libraries.BaseBal
    ''' <summary>
    ''' One connection object is reused by every method here. Each method opens it and closes it
    ''' before returning, and Open throws if it is already open, so a single instance serves one
    ''' call at a time.
    ''' </summary>
    Dim _connection As New SqlConnection
    ''' <summary>
    ''' Kept so the helper objects built here (Objects, Criterias, Report, Reports, Users, User)
    ''' work against the same database.
    ''' </summary>
    Dim _connectionString As String = ""
    Dim _currentuserID As Integer = 0
    ''' <summary>
    ''' Seconds applied to every SqlCommand here through the auto-property's backing field; VB
    ''' names ignore case, so _sqlCommandTimeout is that field. 1200 gives each command up to 20
    ''' minutes instead of ADO.NET's 30-second default.
    ''' </summary>
    Public Property SQLCommandTimeout As Integer = 1200
    Public Property AdministratorID As Integer = 1
    Public Property GuestuserID As Integer = 1

    ''' <summary>
    ''' The connection is created here but not opened; each method opens it when needed.
    ''' </summary>
    Public Sub New(ByVal connectionString As String, ByVal currentuserID As Integer)
        _connection = New SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID
    End Sub

    ''' <summary>
    ''' Delegates to Objects.GetObjectRecords for the ReportView object, passing empty group-by
    ''' and having strings. Parameter names used in whereString must match the keys of
    ''' whereParams.
    ''' </summary>
    Public Function GetReportViews(Optional ByVal selectString As String = "*", Optional ByVal whereString As String = "", Optional ByVal whereParams As Hashtable = Nothing, Optional ByVal orderbystring As String = "", Optional ByVal startRowNumber As Integer = 0, Optional ByVal endRowNumber As Integer = 0) As DataTable
        Dim myobjects As New Objects(_connectionString, _currentuserID)

        Return myobjects.GetObjectRecords("ReportView", selectString, whereString, whereParams, orderbystring, startRowNumber, endRowNumber, "", "")
    End Function

    ''' <summary>
    ''' Works like GetReportViews but for any object name, and passes group-by and having
    ''' clauses through so callers can list aggregated records.
    ''' </summary>
    Public Function GetObjectReportViews(ByVal myobject As String, Optional ByVal selectString As String = "*", Optional ByVal whereString As String = "", Optional ByVal whereParams As Hashtable = Nothing, Optional ByVal orderbystring As String = "", Optional ByVal groupbystring As String = "", Optional ByVal havingstring As String = "", Optional ByVal startRowNumber As Integer = 0, Optional ByVal endRowNumber As Integer = 0) As DataTable
        Dim myobjects As New Objects(_connectionString, _currentuserID)

        Return myobjects.GetObjectRecords(myobject, selectString, whereString, whereParams, orderbystring, startRowNumber, endRowNumber, groupbystring, havingstring)
    End Function

    ''' <summary>
    ''' Returns the first matching row, or Nothing when no report view has that ID, so callers
    ''' must test for Nothing before reading columns.
    ''' </summary>
    Public Function GetReportView(ByVal ID As Integer) As DataRow

        Dim dt As DataTable
        Dim wheres As New List(Of String)
        Dim whereparams As Hashtable

        wheres.Add("ID=@ID")
        whereparams = New Hashtable
        whereparams.Add("@ID", ID)
        ' The leading empty argument skips selectString so it keeps its default of "*".
        dt = Me.GetReportViews(,
            String.Join(" And ", wheres.ToArray),
            whereparams)

        If dt.Rows.Count > 0 Then
            Return dt.Rows(0)
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns only rows with isActive equal to 1, sorted by name, for use as a pick list.
    ''' </summary>
    Public Function GetSelectorReportViews() As DataTable
        Dim wheres As New List(Of String)
        Dim whereparams As Hashtable

        wheres.Add("isActive=@isActive")
        whereparams = New Hashtable
        whereparams.Add("@isActive", 1)
        Return GetReportViews(,
            String.Join(" And ", wheres.ToArray),
            whereparams,
            "name")
    End Function

    ''' <summary>
    ''' Turns a GUID string into the view's integer ID. It returns 0 for a blank or
    ''' whitespace-only input without running a query, and also for a GUID with no matching row.
    ''' Trim of Nothing gives an empty string, so Nothing also returns 0.
    ''' </summary>
    Public Function GetIdByGuID(ByVal guID As String) As Integer
        Dim dt As DataTable
        Dim da As SqlDataAdapter
        Dim cmd As SqlCommand
        Dim strSQL As String

        If Len(Trim(guID)) > 0 Then
            strSQL = "Select id as myid From vwReportView Where guID=@guID;"

            Try
            _connection.Open()
            cmd = New SqlCommand(strSQL, _connection)
            cmd.CommandTimeout = _sqlCommandTimeout
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@guID", guID)
            dt = New DataTable
            da = New SqlDataAdapter()
            da.SelectCommand = cmd
            da.Fill(dt)
            Finally
            _connection.Close()
            End Try
            If dt.Rows.Count > 0 Then
                ' The id column is aliased myid in the query and converted to Integer
                ' implicitly on return.
                Return dt.Rows(0).Item("myid")
            End If
        End If

        Return 0
    End Function

    ''' <summary>
    ''' Returns the active charts of one view ordered by their order column. The column name is
    ''' bracketed because ORDER is a reserved word in T-SQL.
    ''' </summary>
    Public Function GetCharts(ByVal reportviewID As Integer) As DataTable
        Dim strSQL As String
        Dim da As SqlDataAdapter
        Dim cmd As SqlCommand
        Dim dt As DataTable : strSQL = "Select xyz.* From vwReportViewChart xyz Where xyz.reportviewID=@reportviewID And xyz.isActive In (@isActive) Order By xyz.[order];"

        Try
        _connection.Open()
        cmd = New SqlCommand(strSQL, _connection)
        cmd.CommandTimeout = _sqlCommandTimeout
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@reportviewID", reportviewID)
        ' The enum member is sent as its underlying value to compare with the isActive column.
        cmd.Parameters.AddWithValue("@isActive", Enums.Statuses.Active)
        dt = New DataTable
        da = New SqlDataAdapter()
        da.SelectCommand = cmd
        da.Fill(dt)
        Finally
        _connection.Close()
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' Finds other views on the same object with the same name, excluding the row with the
    ''' given id. Example: checking view 5 named Sales on object 12 returns every other Sales
    ''' view on object 12 but not view 5. Passing an id that no row has checks against all rows.
    ''' </summary>
    Public Function GetDuplicateReportViews(ByVal id As Integer, ByVal objectID As Integer, ByVal name As String) As DataTable
        Dim strSQL As String
        Dim da As SqlDataAdapter
        Dim cmd As SqlCommand
        Dim dt As DataTable : strSQL = "Select * From vwReportView Where id<>@id And objectID=@objectID And name=@name;"

        Try
        _connection.Open()
        cmd = New SqlCommand(strSQL, _connection)
        cmd.CommandTimeout = _sqlCommandTimeout
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@id", id)
        cmd.Parameters.AddWithValue("@objectID", objectID)
        cmd.Parameters.AddWithValue("@name", name)
        dt = New DataTable
        da = New SqlDataAdapter()
        da.SelectCommand = cmd
        da.Fill(dt)
        Finally
        _connection.Close()
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' Delegates to Criterias.GetEvaluatedCriteria using the view's CriteriaID and returns its
    ''' string unchanged. wheres and whereparams are passed ByRef, so that call can replace or
    ''' extend the caller's lists in place.
    ''' </summary>
    Public Function GetCriteriaConditions(ByVal reportview As ReportView, ByRef wheres As List(Of String), ByRef whereparams As Hashtable) As String
        Dim mycriterias As New Criterias(_connectionString, _currentuserID)

        Return mycriterias.GetEvaluatedCriteria(reportview.CriteriaID, wheres, whereparams)
    End Function

    ''' <summary>
    ''' Inserts the row, records its field history, then creates a Report linked by
    ''' ReportViewID. The returned item succeeds when the new ID is positive and carries that
    ''' ID.
    ''' </summary>
    Public Function InsertReportView(ByVal reportview As ReportView) As Libraries.ReturnItem
        Dim objectsBal As New Objects(_connectionString, _currentuserID)
        ' The object ID of ReportView is looked up so field history can be read for the new
        ' record.
        Dim reportviewObjectID As Integer = objectsBal.GetIdByName("ReportView")
        Dim recordFieldValues As List(Of Objects.RecordFieldValue)
        Dim returnitem As Libraries.ReturnItem
        Dim strSQL As String
        Dim cmd As SqlCommand
        Dim newID As Integer

        strSQL = "Insert Into [ReportView] (name,[description],ownerID,createdByID,lastModifiedByID,objectID,criteriaID,reportTypeID,label,category,ispublic,orderByFieldID,orderByArrangement,orderByField2ID,orderByArrangement2,aggregateNestFieldID) " & _
            "Values (@name,@description,@ownerID,@createdByID,@lastModifiedByID,@objectID,@criteriaID,@reportTypeID,@label,@category,@ispublic,@orderByFieldID,@orderByArrangement,@orderByField2ID,@orderByArrangement2,@aggregateNestFieldID);"

        Try
        _connection.Open()
        cmd = New SqlCommand(strSQL, _connection)
        cmd.CommandTimeout = _sqlCommandTimeout
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@name", reportview.Name)
        cmd.Parameters.AddWithValue("@description", reportview.Description)
        ' Owner, creator and last modifier all start as the acting user; reportview.OwnerID is
        ' not read on insert.
        cmd.Parameters.AddWithValue("@ownerID", _currentuserID)
        cmd.Parameters.AddWithValue("@createdByID", _currentuserID)
        cmd.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
        ' IDs of 0 or less are stored as NULL rather than 0. The same rule applies below to
        ' criteria, report type, both order-by fields and the aggregate nest field.
        If reportview.ObjectID > 0 Then
            cmd.Parameters.AddWithValue("@objectID", reportview.ObjectID)
        Else
            cmd.Parameters.AddWithValue("@objectID", DBNull.Value)
        End If
        If reportview.CriteriaID > 0 Then
            cmd.Parameters.AddWithValue("@criteriaID", reportview.CriteriaID)
        Else
            cmd.Parameters.AddWithValue("@criteriaID", DBNull.Value)
        End If
        If reportview.ReportTypeID > 0 Then
            cmd.Parameters.AddWithValue("@reportTypeID", reportview.ReportTypeID)
        Else
            cmd.Parameters.AddWithValue("@reportTypeID", DBNull.Value)
        End If
        cmd.Parameters.AddWithValue("@label", reportview.Label)
        cmd.Parameters.AddWithValue("@category", reportview.Category)
        ' The Boolean is stored as 1 or 0.
        cmd.Parameters.AddWithValue("@ispublic", IIf(reportview.IsPublic = True, 1, 0))
        If reportview.OrderByFieldID > 0 Then
            cmd.Parameters.AddWithValue("@orderByFieldID", reportview.OrderByFieldID)
        Else
            cmd.Parameters.AddWithValue("@orderByFieldID", DBNull.Value)
        End If
        cmd.Parameters.AddWithValue("@orderByArrangement", reportview.OrderByArrangement)
        If reportview.OrderByField2ID > 0 Then
            cmd.Parameters.AddWithValue("@orderByField2ID", reportview.OrderByField2ID)
        Else
            cmd.Parameters.AddWithValue("@orderByField2ID", DBNull.Value)
        End If
        cmd.Parameters.AddWithValue("@orderByArrangement2", reportview.OrderByArrangement2)
        If reportview.AggregateNestFieldID > 0 Then
            cmd.Parameters.AddWithValue("@aggregateNestFieldID", reportview.AggregateNestFieldID)
        Else
            cmd.Parameters.AddWithValue("@aggregateNestFieldID", DBNull.Value)
        End If
        ' Appending SCOPE_IDENTITY to the same batch returns the identity created by this
        ' Insert in this scope, not one created by a trigger, so ExecuteScalar yields the new
        ' ID.
        cmd.CommandText += "Select SCOPE_IDENTITY();"
        ' SCOPE_IDENTITY comes back as a decimal and is narrowed to Integer by implicit
        ' conversion.
        newID = cmd.ExecuteScalar
        Finally
        _connection.Close()
        End Try

        ' History is written with Nothing as the prior data because the record did not exist
        ' before this insert.
        recordFieldValues = objectsBal.GetRecordFieldValue(reportviewObjectID, newID)
        returnitem = objectsBal.InsertObjectRecordFieldHistories(recordFieldValues, Nothing)

        ' Each new view gets a companion Report named after it. Its label is used for both the
        ' singular and plural labels, and ReportViewID points back at the new row.
        Dim myreport As New Report(_connectionString, _currentuserID)

        myreport.Name = reportview.Name
        myreport.Label = reportview.Label
        myreport.PluralLabel = reportview.Label
        myreport.ReportViewID = newID

        Dim myreportBal As New Reports(_connectionString, _currentuserID)

        myreportBal.InsertReport(myreport)

        Return New Libraries.ReturnItem(newID > 0, "", newID)
    End Function

    ''' <summary>
    ''' Overwrites every editable column of the row, including isActive, then writes field
    ''' history from the new values together with the values read before the update. Success
    ''' depends only on reportview.ID being positive, not on whether a row matched.
    ''' </summary>
    Public Function UpdateReportView(ByVal reportview As ReportView) As Libraries.ReturnItem
        Dim objectsBal As New Objects(_connectionString, _currentuserID)
        Dim reportviewObjectID As Integer = objectsBal.GetIdByName("ReportView")
        Dim recordFieldValues As List(Of Objects.RecordFieldValue)
        Dim oldrecordObjectDatas As List(Of Objects.RecordObjectData)
        Dim returnitem As Libraries.ReturnItem
        Dim strSQL As String
        Dim cmd As SqlCommand

        ' The old values must be read before the Update runs; afterwards the row holds only
        ' the new values and the prior state would be lost to the history.
        oldrecordObjectDatas = objectsBal.GetRecordObjectData(reportviewObjectID, reportview.ID)
        strSQL = "Update [ReportView] Set name=@name,[description]=@description,ownerID=COALESCE(@ownerID,ownerID),lastModifiedByID=@lastModifiedByID,lastModifiedDate=@lastModifiedDate,objectID=@objectID,criteriaID=@criteriaID,reportTypeID=@reportTypeID,label=@label,category=@category,ispublic=@ispublic,orderByFieldID=@orderByFieldID,orderByArrangement=@orderByArrangement,orderByField2ID=@orderByField2ID,orderByArrangement2=@orderByArrangement2,aggregateNestFieldID=@aggregateNestFieldID,isActive=@isActive " & _
            "Where ID=@ID;"

        Try
        _connection.Open()
        cmd = New SqlCommand(strSQL, _connection)
        cmd.CommandTimeout = _sqlCommandTimeout
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@ID", reportview.ID)
        cmd.Parameters.AddWithValue("@name", reportview.Name)
        cmd.Parameters.AddWithValue("@description", reportview.Description)
        If reportview.OwnerID > 0 Then
            cmd.Parameters.AddWithValue("@ownerID", reportview.OwnerID)
        Else
            cmd.Parameters.AddWithValue("@ownerID", DBNull.Value)
        End If
        cmd.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
        ' lastModifiedDate is set in UTC from this machine's clock.
        cmd.Parameters.AddWithValue("@lastModifiedDate", Date.UtcNow)
        If reportview.ObjectID > 0 Then
            cmd.Parameters.AddWithValue("@objectID", reportview.ObjectID)
        Else
            cmd.Parameters.AddWithValue("@objectID", DBNull.Value)
        End If
        If reportview.CriteriaID > 0 Then
            cmd.Parameters.AddWithValue("@criteriaID", reportview.CriteriaID)
        Else
            cmd.Parameters.AddWithValue("@criteriaID", DBNull.Value)
        End If
        If reportview.ReportTypeID > 0 Then
            cmd.Parameters.AddWithValue("@reportTypeID", reportview.ReportTypeID)
        Else
            cmd.Parameters.AddWithValue("@reportTypeID", DBNull.Value)
        End If
        cmd.Parameters.AddWithValue("@label", reportview.Label)
        cmd.Parameters.AddWithValue("@category", reportview.Category)
        cmd.Parameters.AddWithValue("@ispublic", IIf(reportview.IsPublic = True, 1, 0))
        If reportview.OrderByFieldID > 0 Then
            cmd.Parameters.AddWithValue("@orderByFieldID", reportview.OrderByFieldID)
        Else
            cmd.Parameters.AddWithValue("@orderByFieldID", DBNull.Value)
        End If
        cmd.Parameters.AddWithValue("@orderByArrangement", reportview.OrderByArrangement)
        If reportview.OrderByField2ID > 0 Then
            cmd.Parameters.AddWithValue("@orderByField2ID", reportview.OrderByField2ID)
        Else
            cmd.Parameters.AddWithValue("@orderByField2ID", DBNull.Value)
        End If
        cmd.Parameters.AddWithValue("@orderByArrangement2", reportview.OrderByArrangement2)
        If reportview.AggregateNestFieldID > 0 Then
            cmd.Parameters.AddWithValue("@aggregateNestFieldID", reportview.AggregateNestFieldID)
        Else
            cmd.Parameters.AddWithValue("@aggregateNestFieldID", DBNull.Value)
        End If
        ' Unlike the insert, the update writes isActive, so a view can be deactivated here;
        ' the value is stored as 1 or 0.
        cmd.Parameters.AddWithValue("@isActive", IIf(reportview.IsActive = True, 1, 0))
        cmd.ExecuteNonQuery()
        Finally
        _connection.Close()
        End Try

        recordFieldValues = objectsBal.GetRecordFieldValue(reportviewObjectID, reportview.ID)
        returnitem = objectsBal.InsertObjectRecordFieldHistories(recordFieldValues, oldrecordObjectDatas)

        Return New Libraries.ReturnItem(reportview.ID > 0, "", reportview.ID)
    End Function

    ''' <summary>
    ''' Copies a view through the spCloneReportView stored procedure with a new name, label and
    ''' description. It takes the first column of the first result row as the new ID and records
    ''' history for the clone with no prior data. Unlike InsertReportView, no companion Report
    ''' is created here.
    ''' </summary>
    Public Function CloneReportView(ByVal reportviewID As Integer, ByVal name As String, ByVal label As String, ByVal description As String) As Libraries.ReturnItem
        Dim objectsBal As New Objects(_connectionString, _currentuserID)
        Dim reportviewObjectID As Integer = objectsBal.GetIdByName("ReportView")
        Dim recordFieldValues As List(Of Objects.RecordFieldValue)
        Dim returnitem As Libraries.ReturnItem
        Dim strSQL As String
        Dim cmd As SqlCommand
        Dim newID As Integer

        strSQL = "spCloneReportView"

        Try
        Me._connection.Open()
        cmd = New SqlCommand(strSQL, Me._connection)
        cmd.CommandTimeout = Me._sqlCommandTimeout
        ' StoredProcedure makes the text a procedure name, and the parameters are bound to it
        ' by name.
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@reportviewID", reportviewID)
        cmd.Parameters.AddWithValue("@name", name)
        cmd.Parameters.AddWithValue("@description", description)
        cmd.Parameters.AddWithValue("@label", label)
        cmd.Parameters.AddWithValue("@userID", Me._currentuserID)
        newID = cmd.ExecuteScalar
        Finally
        Me._connection.Close()
        End Try

        recordFieldValues = objectsBal.GetRecordFieldValue(reportviewObjectID, newID)
        returnitem = objectsBal.InsertObjectRecordFieldHistories(recordFieldValues, Nothing)

        Return New Libraries.ReturnItem(newID > 0, "", newID)
    End Function

    ''' <summary>
    ''' Runs spDeleteReportView for the view and the acting user. Success means the procedure's
    ''' scalar result is positive, and that value is returned as the item's ID.
    ''' </summary>
    Public Function DeleteReportView(ByVal reportviewID As Integer) As Libraries.ReturnItem
        Dim strSQL As String
        Dim cmd As SqlCommand
        Dim newID As Integer

        strSQL = "spDeleteReportView"

        Try
        _connection.Open()
        cmd = New SqlCommand(strSQL, _connection)
        cmd.CommandTimeout = _sqlCommandTimeout
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@reportviewID", reportviewID)
        cmd.Parameters.AddWithValue("@userID", _currentuserID)
        newID = cmd.ExecuteScalar
        Finally
        _connection.Close()
        End Try

        Return New Libraries.ReturnItem(newID > 0, "", newID)
    End Function

    Public Function InsertAccesses(ByVal reportviewID As Integer, ByVal accesses As List(Of AccessibleTo)) As Libraries.ReturnItem
        Dim blnSuccess As Boolean = True
        Dim returnString As String = ""
        Dim whereparams As New Hashtable
        Dim i As Integer
        Dim strSQL As String

        If Not accesses Is Nothing AndAlso accesses.Count > 0 Then
            i = 0
            strSQL = ""
            For Each access In accesses
                i += 1
                ' Selecting from vwGroup inserts only groups that exist there, and the Not In
                ' subquery skips groups already linked to this view, so repeating a call adds
                ' no duplicate access rows.
                strSQL += "Insert Into [ReportViewAccess] (createdByID,lastModifiedByID,reportviewID,groupID) " & _
                    "Select @createdByID,@lastModifiedByID,@reportviewID,ID " & _
                    "From vwGroup " & _
                    "Where ID In (@groupID" & i & ") And ID Not In (Select groupID From vwReportViewAccess Where reportviewID=@reportviewID);"

                ' The counter restarts at 1 on each call, so the numbered names only need to
                ' be unique within this batch.
                whereparams.Add("@groupID" & i, access.GroupID)
            Next

            Try
                _connection.Open()
                Dim cmd As New SqlCommand(strSQL, _connection)
                Dim item As String

                cmd.CommandTimeout = _sqlCommandTimeout
                cmd.Parameters.Clear()
                If Not whereparams Is Nothing Then
                    ' Hashtable order is arbitrary, which does not matter because SqlClient
                    ' binds these parameters by name.
                    For Each item In whereparams.Keys
                        cmd.Parameters.AddWithValue(item, whereparams.Item(item))
                    Next
                End If
                cmd.Parameters.AddWithValue("@createdByID", _currentuserID)
                cmd.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
                cmd.Parameters.AddWithValue("@reportviewID", reportviewID)
                cmd.ExecuteNonQuery()
                _connection.Close()

                blnSuccess = True

            Catch ex As Exception
                ' The full exception text, including the stack trace, becomes the returned
                ' message.
                returnString = ex.ToString

                If _connection.State = ConnectionState.Open Then
                    _connection.Close()
                End If

                blnSuccess = False
            End Try
        End If

        Return New Libraries.ReturnItem(blnSuccess, returnString)
    End Function

    ''' <summary>
    ''' Removes every group access row for the view. InsertAccesses only adds missing groups and
    ''' never removes any, so calling this first replaces the whole set.
    ''' </summary>
    Public Function DeleteAllAccesses(ByVal reportviewID As Integer) As Libraries.ReturnItem
        Dim blnSuccess As Boolean = True
        Dim returnString As String = ""
        Dim strSQL As String

        strSQL = "Delete From [ReportViewAccess] Where reportviewID=@reportviewID;"

        Try
            _connection.Open()
            Dim cmd As New SqlCommand(strSQL, _connection)

            cmd.CommandTimeout = _sqlCommandTimeout
            cmd.Parameters.AddWithValue("@reportviewID", reportviewID)
            cmd.ExecuteNonQuery()
            _connection.Close()

            blnSuccess = True

        Catch ex As Exception
            returnString = ex.ToString

            If _connection.State = ConnectionState.Open Then
                _connection.Close()
            End If

            blnSuccess = False
        End Try

        Return New Libraries.ReturnItem(blnSuccess, returnString)
    End Function

    Public Function InsertFields(ByVal reportviewID As Integer, ByVal fields As List(Of FieldAssignment)) As Libraries.ReturnItem
        Dim blnSuccess As Boolean = True
        Dim returnString As String = ""
        Dim whereparams As New Hashtable
        Dim i As Integer
        Dim strSQL As String

        If Not fields Is Nothing AndAlso fields.Count > 0 Then
            i = 0
            strSQL = ""
            For Each field In fields
                i += 1
                ' A field is inserted only if it exists in vwField and is not already assigned
                ' to this view. For an existing assignment, the new alias, order and aggregate
                ' settings are not applied.
                strSQL += "Insert Into [ReportViewFieldAssignment] (createdByID,lastModifiedByID,reportviewID,aggregateFunctionID,[alias],[order],[showInnerChart],fieldID) " & _
                    "Select @createdByID,@lastModifiedByID,@reportviewID,@aggregateFunctionID" & i & ",@alias" & i & ",@order" & i & ",@showInnerChart" & i & ",ID " & _
                    "From vwField " & _
                    "Where ID In (@fieldID" & i & ") And ID Not In (Select fieldID From vwReportViewFieldAssignment Where reportviewID=@reportviewID);"

                whereparams.Add("@fieldID" & i, field.FieldID)
                ' An aggregate function ID of 0 or less is stored as NULL.
                If field.AggregateFunctionId > 0 Then
                    whereparams.Add("@aggregateFunctionID" & i, field.AggregateFunctionId)
                Else
                    whereparams.Add("@aggregateFunctionID" & i, DBNull.Value)
                End If
                whereparams.Add("@alias" & i, field.Alias)
                whereparams.Add("@order" & i, field.Order)
                ' The Boolean is sent as a bit value.
                whereparams.Add("@showInnerChart" & i, field.ShowInnerChart)
            Next

            Try
                _connection.Open()
                Dim cmd As New SqlCommand(strSQL, _connection)
                Dim item As String

                cmd.CommandTimeout = _sqlCommandTimeout
                cmd.Parameters.Clear()
                If Not whereparams Is Nothing Then
                    For Each item In whereparams.Keys
                        cmd.Parameters.AddWithValue(item, whereparams.Item(item))
                    Next
                End If
                cmd.Parameters.AddWithValue("@createdByID", _currentuserID)
                cmd.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
                cmd.Parameters.AddWithValue("@reportviewID", reportviewID)
                cmd.ExecuteNonQuery()
                _connection.Close()

                blnSuccess = True

            Catch ex As Exception
                returnString = ex.ToString

                If _connection.State = ConnectionState.Open Then
                    _connection.Close()
                End If

                blnSuccess = False
            End Try
        End If

        Return New Libraries.ReturnItem(blnSuccess, returnString)
    End Function

    ''' <summary>
    ''' Removes every field assignment for the view. InsertFields skips fields that are already
    ''' assigned, so deleting first is how the alias, order or aggregate of an existing
    ''' assignment gets changed.
    ''' </summary>
    Public Function DeleteAllFelds(ByVal reportviewID As Integer) As Libraries.ReturnItem
        Dim blnSuccess As Boolean = True
        Dim returnString As String = ""
        Dim strSQL As String

        strSQL = "Delete From [ReportViewFieldAssignment] Where reportviewID=@reportviewID;"

        Try
            _connection.Open()
            Dim cmd As New SqlCommand(strSQL, _connection)

            cmd.CommandTimeout = _sqlCommandTimeout
            cmd.Parameters.AddWithValue("@reportviewID", reportviewID)
            cmd.ExecuteNonQuery()
            _connection.Close()

            blnSuccess = True

        Catch ex As Exception
            returnString = ex.ToString

            If _connection.State = ConnectionState.Open Then
                _connection.Close()
            End If

            blnSuccess = False
        End Try

        Return New Libraries.ReturnItem(blnSuccess, returnString)
    End Function

    ''' <summary>
    ''' Returns False for a current user ID of 0 or less, and True without querying views for
    ''' users with the ManageReport permission. Otherwise the view must exist and be owned by
    ''' the user, be public, or be shared with one of the user's groups.
    ''' </summary>
    Public Function HasReportViewAccess(ByVal reportviewID As Integer) As Boolean
        Dim blnReturn As Boolean = False
        Dim returnString As String = ""
        Dim currentUser As User
        Dim mygroups As DataTable
        Dim mydatatable As DataTable

        If Me._currentuserID > 0 Then
            currentUser = New User(Me._currentuserID, Me._connectionString, Me._currentuserID)
            If currentUser.HasPermission(Enums.Permissions.ManageReport) = True Then
                blnReturn = True
            Else
                Dim groupIDs As New List(Of String)
                Dim mygroupBal As New Users(Me._connectionString, Me._currentuserID)
                Dim wheres As List(Of String)
                Dim whereparams As Hashtable

                ' Null GroupID values are skipped, and the remaining IDs are written as text
                ' into the In list.
                mygroups = mygroupBal.GetAssociatedGroups(Me._currentuserID)
                For Each mygrouprow As DataRow In mygroups.Rows
                    If Not IsDBNull(mygrouprow("GroupID")) Then
                        groupIDs.Add(mygrouprow("GroupID").ToString)
                    End If
                Next

                ' An empty In () list is invalid SQL, so a single 0 is added when the user has
                ' no groups, leaving only the owner and public tests able to match.
                If groupIDs.Count = 0 Then
                    groupIDs.Add("0")
                End If

                wheres = New List(Of String)
                whereparams = New Hashtable
                wheres.Add("ID=@reportviewID")
                ' Example: groups 3 and 7 produce "GroupID In (3,7)", and the requested view
                ' matches if the user owns it, it is public, or vwReportViewAccess links it to
                ' group 3 or 7.
                wheres.Add("(ownerID=@ownerID OR isPublic=1 OR ID In (Select reportviewID From vwReportViewAccess Where GroupID In (" & String.Join(",", groupIDs.ToArray) & ")))")
                whereparams.Add("@reportviewID", reportviewID)
                whereparams.Add("@ownerID", currentUser.ID)

                mydatatable = Me.GetReportViews(,
                                             String.Join(" And ", wheres.ToArray),
                                             whereparams)
                ' Any returned row grants access, since the ID filter limits the result to the
                ' requested view.
                blnReturn = mydatatable.Rows.Count > 0
            End If
        End If

        Return blnReturn
    End Function

    ''' <summary>
    ''' A group that may open a view. InsertAccesses reads only GroupID, so ID and Group__Name
    ''' are not written by that call.
    ''' </summary>
    Public Class AccessibleTo
        Public Property ID As Integer = 0
        Public Property GroupID As Integer = 0
        Public Property Group__Name As String = ""

        Public Sub New()

        End Sub

        ''' <summary>
        ''' Group__Name keeps its default empty string.
        ''' </summary>
        Public Sub New(ByVal ID As Integer, ByVal groupID As Integer)
            Me.ID = ID
            Me.GroupID = groupID
        End Sub
    End Class

    ''' <summary>
    ''' Holds the settings of one field on a view. InsertFields reads FieldID,
    ''' AggregateFunctionId, Alias, Order and ShowInnerChart, while ID, Field__Name and
    ''' Field__Label are not written by it.
    ''' </summary>
    Public Class FieldAssignment
        Public Property ID As Integer = 0
        Public Property FieldID As Integer = 0
        Public Property Field__Name As String = ""
        Public Property Field__Label As String = ""
        Public Property AggregateFunctionId As Integer = 0
        Public Property [Alias] As String = ""
        Public Property Order As Integer = 0
        Public Property ShowInnerChart As Boolean = False

        Public Sub New()

        End Sub

        ''' <summary>
        ''' The other settings keep their defaults: AggregateFunctionId 0, which InsertFields
        ''' stores as NULL, an empty alias, order 0 and ShowInnerChart False.
        ''' </summary>
        Public Sub New(ByVal ID As Integer, ByVal fieldID As Integer)
            Me.ID = ID
            Me.FieldID = fieldID
        End Sub
    End Class
End Class
