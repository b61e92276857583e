Imports Core.Enums
Imports System.Data.SqlClient
Imports Core.Extensions
Imports System.Web

Partial Public Class Objects
    Inherits Libraries.BaseBal

    ''' <summary>
    ''' Runs the follow-up work queued for a transaction in a fixed order: email notifications, then
    ''' field updates, then API jobs. A failed item sets Value False and adds a message, but the
    ''' remaining items still run. At the end the transaction is completed, and its error flag is
    ''' set if anything failed. An unexpected exception is logged, and the transaction is completed
    ''' as an error.
    ''' </summary>
    Public Function EndTransaction(ByVal transactionID As Integer) As Libraries.ReturnItem

        ' ID 0 means there is no transaction, so success is returned without loading or completing
        ' anything.
        If transactionID = 0 Then
            Return New Libraries.ReturnItem(True)
        End If

        Dim result As New Libraries.ReturnItem(True)
        Try
            Dim trans As New Transaction(transactionID, _connectionString, _currentuserID)

            ' An errored, completed or inactive transaction returns Value True without doing any
            ' work or calling CompleteTransaction, so a repeated call after completion changes
            ' nothing.
            If Not trans.IsError And Not trans.IsCompleted And trans.IsActive Then
                'get emails
                Dim cr As New Cores(_connectionString, _currentuserID)
                Dim tr As New Transactions(_connectionString, _currentuserID)
                Dim dtEmailNotificationJobAssignments As DataTable = tr.GetEmailNotificationJobAssignments(transactionID)
                'get field updates
                Dim dtFieldUpdateJobAssignments As DataTable = tr.GetFieldUpdateJobAssignments(transactionID)
                'get api jobs
                Dim dtAPIJobSetupJobAssignments As DataTable = tr.GetAPIJobSetupJobAssignments(transactionID)

                Dim coreRow As DataRow = cr.GetCore(1)

                ' Parent object IDs from all three job tables are collected as text, duplicates
                ' included. Example: rows with ParentObjectID 5, 5 and 9 give "ObjectID In
                ' (5,5,9)", which matches the same fields as In (5,9).
                Dim objectIDs As New List(Of String)
                For Each dr As DataRow In dtEmailNotificationJobAssignments.Rows
                    objectIDs.Add(dr("ParentObjectID").ToString)
                Next

                For Each dr As DataRow In dtFieldUpdateJobAssignments.Rows
                    objectIDs.Add(dr("ParentObjectID").ToString)
                Next

                For Each dr As DataRow In dtAPIJobSetupJobAssignments.Rows
                    objectIDs.Add(dr("ParentObjectID").ToString)
                Next

                ' Maps each ObjectID, as text, to its loaded Field list. The email step reads this
                ' map to find Lookup fields, so its keys must use the same ToString form as
                ' dr("ParentObjectID").ToString.
                Dim objectFieldHT As New Hashtable
                If objectIDs.Count > 0 Then
                    Dim fwhere As New List(Of String)
                    fwhere.Add("ObjectID In (" & String.Join(",", objectIDs.ToArray) & ")")
                    Dim fs As New Fields(_connectionString, _currentuserID)
                    Dim dtFields As DataTable = fs.GetFields("*", String.Join(" And ", fwhere.ToArray))
                    For Each dr As DataRow In dtFields.Rows
                        If Not objectFieldHT.ContainsKey(dr("ObjectID").ToString) Then
                            objectFieldHT.Add(dr("ObjectID").ToString, New List(Of Field))
                        End If
                        Dim f As New Field(_connectionString, _currentuserID)
                        f.LoadDataRow(dr)
                        CType(objectFieldHT(dr("ObjectID").ToString), List(Of Field)).Add(f)
                    Next
                End If

                ' Builds one template per assignment row ID, and the first row with a given ID
                ' wins. Each template gets parameters for the parent record and, for every Lookup
                ' field of the parent object, for the record that the field points to.
                Dim dictEmailTemplate As New Dictionary(Of Integer, EmailTemplate)
                For Each dr As DataRow In dtEmailNotificationJobAssignments.Rows
                    If Not dictEmailTemplate.ContainsKey(dr("ID")) Then
                        Dim e As New EmailTemplate(dr("EmailTemplateID"), _connectionString, _currentuserID)
                        e.AddObjectFieldParameters(dr("ParentObjectID"), dr("ParentID"), "")
                        Dim parentRecord As DataRow = GetObjectRecordByID(dr("ParentObjectID"), dr("ParentID"))
                        ' If the fields query returned no rows for this object, the map has no
                        ' entry and CType yields Nothing. The loop then throws, and control passes
                        ' to the Catch block.
                        For Each f As Field In CType(objectFieldHT(dr("ParentObjectID").ToString), List(Of Field))
                            If f.FieldTypeID = Enums.FieldTypes.Lookup Then
                                ' Val turns the lookup column's text into a number, so a blank or
                                ' non-numeric value becomes 0.
                                e.AddObjectFieldParameters(f.Parent__ObjectID, Val(parentRecord(f.Name).ToString), "")
                            End If
                        Next
                        dictEmailTemplate.Add(dr("ID"), e)
                    End If
                Next

                ' Sends one email per assignment row to that row's ToAddress. A failed send
                ' records the row's GuID and moves on to the next row.
                For Each dr As DataRow In dtEmailNotificationJobAssignments.Rows
                    Dim t As EmailTemplate = dictEmailTemplate(dr("ID"))
                    If Not t Is Nothing Then
                        Dim se As New Libraries.SendTemplateEmail(t, dr("SendEmailFromAddress").ToString)
                        se.AddTo(dr("ToAddress").ToString)
                        se.ParentID = dr("ParentID")
                        se.ParentObjectID = dr("ParentObjectID")
                        If Not se.SendEmail(_connectionString, _currentuserID) Then
                            result.Value = False
                            result.AddMessage("Unable to send email. Job ID: " & dr("GuID").ToString)
                        End If
                    End If
                Next

                Dim recordIDObjectParentID As New Hashtable
                ' Each field-update row becomes a two-value update: the named field set to the
                ' row's Value, plus the ID value that identifies the record. The steps follow the
                ' same order as UpdateObjectRecords.
                For Each dr As DataRow In dtFieldUpdateJobAssignments.Rows
                    Dim recordFieldValueList As New List(Of RecordFieldValue)
                    Dim o As New [Object](dr("ParentObjectID"), _connectionString, _currentuserID)
                    ' Read before the update, so the history compares the old value with the new
                    ' one.
                    Dim recordObjectDataList As List(Of RecordObjectData) = GetRecordObjectData(o.ID, dr("ParentID"))

                    recordFieldValueList.Add(New RecordFieldValue(dr("ParentID"), o.GetField(dr("Field__Name").ToString), dr("Value")))
                    recordFieldValueList.Add(New RecordFieldValue(dr("ParentID"), o.GetField("ID"), dr("ParentID")))

                    ' Validation messages are passed through as they are, whereas an update
                    ' failure gets a generic message with the job GuID. The history result ir does
                    ' not affect the outcome.
                    Dim vr As Libraries.ReturnItem = ValidateRecordFieldValues(recordFieldValueList, ActionEvents.Update)
                    If vr.Value Then
                        Dim ur As Libraries.ReturnItem = UpdateObjectRecordFieldValues(recordFieldValueList)
                        If ur.Value Then
                            Dim ir As Libraries.ReturnItem = InsertObjectRecordFieldHistories(recordFieldValueList, recordObjectDataList)
                        Else
                            result.Value = False
                            result.AddMessage("Unable to update field. Job ID: " & dr("GuID").ToString)
                        End If
                    Else
                        result.Value = False
                        For Each i As String In vr.GetMessages
                            result.AddMessage(i)
                        Next
                    End If
                Next

                Dim bal As New APIJobs(_connectionString, _currentuserID)
                For Each dr As DataRow In dtAPIJobSetupJobAssignments.Rows
                    ' Queues one API job per row, using the row's job type and ParentID.
                    Dim ir As Libraries.ReturnItem = bal.InsertAPIJob(dr("APIJobSetup__APIJobTypeID"), dr("ParentID"))
                    If Not ir.Value Then
                        result.Value = False
                        result.AddMessage("Unable to setup API Job. Job ID: " & dr("GuID").ToString)
                    End If
                Next

                ' The error flag is the inverse of result.Value, so a single failed email, update
                ' or API job marks the whole transaction as an error, even though the steps that
                ' succeeded have already taken effect.
                tr.CompleteTransaction(transactionID, Not result.Value)
            End If
        Catch ex As Exception
            ' Description holds the message. InnerException holds the inner exception's text if
            ' there is one, otherwise the full exception text. Inside a web request the path,
            ' query string and client address are also recorded; outside one, the first address of
            ' the local host is recorded.
            Dim e As New [Error](_connectionString, _currentuserID)
            e.Description = ex.Message.ToString
            If System.Web.HttpContext.Current IsNot Nothing Then
                If ex.InnerException IsNot Nothing Then
                    e.InnerException = ex.InnerException.ToString
                Else
                    e.InnerException = ex.ToString
                End If
                e.URL = HttpContext.Current.Request.Path & "?" & HttpContext.Current.Request.ServerVariables("QUERY_STRING")
                e.HostAddress = HttpContext.Current.Request.UserHostAddress.ToString
            Else
                Dim host As System.Net.IPHostEntry = System.Net.Dns.GetHostEntry(System.Net.Dns.GetHostName())
                If ex.InnerException IsNot Nothing Then
                    e.InnerException = ex.InnerException.ToString
                Else
                    e.InnerException = ex.ToString
                End If
                e.HostAddress = host.AddressList(0).ToString
            End If
            Dim ebal As New Errors(_connectionString, _currentuserID)
            ebal.InsertError(e, True)
            ' Like a step that fails, the failure is reported and the transaction ends as an error.
            result.Value = False
            result.AddMessage(ex.Message)
            Call New Transactions(_connectionString, _currentuserID).CompleteTransaction(transactionID, True)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Unlike EndTransaction, ID 0 returns Value False here. Any other ID deletes the transaction
    ''' and returns True, because DeleteTransaction's outcome is not inspected.
    ''' </summary>
    Public Function CancelTransaction(ByVal transactionID As Integer) As Libraries.ReturnItem
        If transactionID = 0 Then
            Return New Libraries.ReturnItem(False)
        End If

        Dim result As New Libraries.ReturnItem(True)
        Dim trs As New Transactions(_connectionString, _currentuserID)
        trs.DeleteTransaction(transactionID)

        Return result
    End Function

    Public Function GetRecordSQLString(ByVal myobject As String, ByVal naming As String, Optional ByVal selectstring As String = "*", Optional ByVal wherestring As String = "", Optional ByVal orderbystring As String = "", Optional ByVal groupbystring As String = "", Optional ByVal havingstring As String = "", Optional ByVal enforceAccess As Boolean = True) As String
        Dim sqlString As String = "Select " & selectstring & "  From " &
            "( Select xyz_" & naming & ".* From vw" & myobject & " xyz_" & naming
        If enforceAccess Then
            Dim objectID As Integer = GetBaseObjectIdByName(myobject)
            ' The group list is loaded once per instance and then reused, so later calls on the
            ' same instance do not see group changes. A user with no groups gets the single entry
            ' "0", so the In list is never empty.
            If _currentuserAssociatedGroupIDStringList Is Nothing Then
                _currentuserAssociatedGroupIDStringList = New List(Of String)
                Dim u As New Users(_connectionString, _currentuserID)
                Dim drGroups As DataTable = u.GetAssociatedGroups(_currentuserID)
                For Each dr As DataRow In drGroups.Rows
                    If Not IsDBNull(dr("GroupID")) Then
                        _currentuserAssociatedGroupIDStringList.Add(dr("GroupID").ToString)
                    End If
                Next
                If _currentuserAssociatedGroupIDStringList.Count = 0 Then
                    _currentuserAssociatedGroupIDStringList.Add("0")
                End If
            End If
            ' Keeps only those rows whose ID appears in vwAccess for this object and for one of
            ' the user's groups.
            sqlString &= " Where xyz_" & naming & ".ID In (Select Distinct xyz_" & naming & "_ra.RecordID From vwAccess xyz_" & naming & "_ra Where xyz_" & naming & "_ra.ObjectID=" & objectID & " And xyz_" & naming & "_ra.GroupID In (" & String.Join(",", _currentuserAssociatedGroupIDStringList.ToArray) & ")) "
        End If
        sqlString &= ")x_" & naming
        ' Each optional clause is added only when its text is not blank. The clauses apply to the
        ' outer alias, so they refer to the view's columns.
        If Len(Trim(wherestring)) > 0 Then
            sqlString &= " Where " & wherestring
        End If
        If Len(Trim(groupbystring)) > 0 Then
            sqlString &= " Group By " & groupbystring
        End If
        If Len(Trim(havingstring)) > 0 Then
            sqlString &= " Having " & havingstring
        End If
        If Len(Trim(orderbystring)) > 0 Then
            sqlString &= " Order By " & orderbystring
        End If
        Return sqlString
    End Function

    ''' <summary>
    ''' Reads from vwObject through the same path as any other object, including access enforcement
    ''' and paging.
    ''' </summary>
    Public Function GetObjects(Optional ByVal selectString As String = "*", Optional ByVal whereString As String = "", Optional ByVal whereParams As Hashtable = Nothing, Optional ByVal orderbystring As String = "", Optional ByVal startRowNumber As Integer = 0, Optional ByVal endRowNumber As Integer = 0) As DataTable
        Return GetObjectRecords("Object", selectString, whereString, whereParams, orderbystring, startRowNumber, endRowNumber)
    End Function

    ''' <summary>
    ''' Whether access is enforced depends on the object and the current user. The method returns
    ''' the filled table, or an empty one if the query fails.
    ''' </summary>
    Public Function GetObjectRecords(ByVal myobject As String, Optional ByVal selectString As String = "*", Optional ByVal whereString As String = "", Optional ByVal whereParams As Hashtable = Nothing, Optional ByVal orderbystring As String = "", Optional ByVal startRowNumber As Integer = 0, Optional ByVal endRowNumber As Integer = 0, Optional ByVal groupbystring As String = "", Optional ByVal havingstring As String = "") As DataTable
        Dim enforceAccess As Boolean = GetIsAccessEnforcedByName(myobject, _currentuserID)

        Dim pk As String = "ID"
        Dim v As String = "vw" & myobject

        ' Appends ",ID" so that ordering is stable for paging, except when grouping. The check is
        ' a substring match, so "PaidDate" already contains "id" and gets no ID appended.
        If Len(Trim(orderbystring)) > 0 And Not LCase(orderbystring).Contains("id") And Len(groupbystring) = 0 Then
            orderbystring = orderbystring & ",ID"
        End If
        ' Paging needs endRowNumber greater than startRowNumber. If startRowNumber is 1, a Top is
        ' enough. Otherwise the method keeps the IDs in the first endRowNumber rows but not in the
        ' first startRowNumber-1 rows. Example: 11 to 20 keeps the Top 20 IDs minus the Top 10,
        ' which gives rows 11 to 20.
        If startRowNumber > 0 And endRowNumber > startRowNumber Then
            If startRowNumber = 1 Then
                selectString = " Top " & endRowNumber & " " & selectString
            Else
                ' The right-hand side is evaluated before the assignment, so the inner subqueries
                ' use the caller's original filter, not the ID clause being built.
                whereString = whereString & IIf(Len(Trim(whereString)) > 0, " And ", "") & " " & pk & " In (" &
                                "Select " & pk & " From " & v & " Where " & pk & " In (Select Top " & endRowNumber & " " & pk & " From (" & GetRecordSQLString(myobject, "endrow", "Top " & endRowNumber & " " & pk, whereString, orderbystring, "", "", enforceAccess) & ")endrow2 Order By " & pk & ") And " & pk & " Not In (Select Top " & startRowNumber & " " & pk & " From (" & GetRecordSQLString(myobject, "startrow", "Top " & startRowNumber - 1 & " " & pk, whereString, orderbystring, "", "", enforceAccess) & ")startrow2 Order By " & pk & "))"
            End If
        End If

        Dim sqlString As String = GetRecordSQLString(myobject, "main", selectString, whereString, orderbystring, groupbystring, havingstring, enforceAccess) & ";"

        Dim dt As New DataTable
        Try
            Dim SQLparams As String = ""

            _connection.Open()

            Dim comm As New SqlCommand(sqlString, _connection)
            comm.CommandTimeout = _sqlCommandTimeout
            comm.Parameters.Clear()

            ' Parameters are added under their exact key, so keys must include the @ prefix used
            ' in whereString.
            If whereParams IsNot Nothing Then
                For Each key As String In whereParams.Keys
                    comm.Parameters.AddWithValue(key, whereParams(key))
                    SQLparams &= key & "=" & whereParams(key) & "<br/>"
                Next
            End If

            Dim dAdapter As New SqlClient.SqlDataAdapter
            dAdapter.SelectCommand = comm

            dAdapter.Fill(dt)
            _connection.Close()

        Catch ex As Exception
            ' Failures are recorded in _exceptions rather than thrown, so an empty result can mean
            ' either no rows or a failed query.
            _exceptions.Add(ex)
            If _connection.State = ConnectionState.Open Then
                _connection.Close()
            End If
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Produces a standalone script rather than running it. Each parameter is declared as
    ''' nvarchar(4000) and set as a Unicode literal, followed by the same query that
    ''' GetObjectRecords would run. The optional parameters come in a different order from
    ''' GetObjectRecords, with group and having before the row numbers.
    ''' </summary>
    Public Function GetObjectRecordsSQL(ByVal myobject As String, Optional ByVal selectString As String = "*", Optional ByVal whereString As String = "", Optional ByVal whereParams As Hashtable = Nothing, Optional ByVal orderbystring As String = "", Optional ByVal groupbystring As String = "", Optional ByVal havingstring As String = "", Optional ByVal startRowNumber As Integer = 0, Optional ByVal endRowNumber As Integer = 0) As String
        Dim enforceAccess As Boolean = GetIsAccessEnforcedByName(myobject, _currentuserID)

        Dim pk As String = "ID"
        Dim v As String = "vw" & myobject

        If Len(Trim(orderbystring)) > 0 And Not LCase(orderbystring).Contains("id") And Len(groupbystring) = 0 Then
            orderbystring = orderbystring & ",ID"
        End If
        If startRowNumber > 0 And endRowNumber > startRowNumber Then
            If startRowNumber = 1 Then
                selectString = " Top " & endRowNumber & " " & selectString
            Else
                whereString = whereString & IIf(Len(Trim(whereString)) > 0, " And ", "") & " " & pk & " In (" &
                                "Select " & pk & " From " & v & " Where " & pk & " In (Select Top " & endRowNumber & " " & pk & " From (" & GetRecordSQLString(myobject, "endrow", "Top " & endRowNumber & " " & pk, whereString, orderbystring, "", "", enforceAccess) & ")endrow2 Order By " & pk & ") And " & pk & " Not In (Select Top " & startRowNumber & " " & pk & " From (" & GetRecordSQLString(myobject, "startrow", "Top " & startRowNumber - 1 & " " & pk, whereString, orderbystring, "", "", enforceAccess) & ")startrow2 Order By " & pk & "))"
            End If
        End If


        Dim sqlString As String = ""
        'Declare Parameters
        If whereParams IsNot Nothing Then
            For Each k As String In whereParams.Keys
                sqlString &= "Declare " & k & " As nvarchar(4000);" & Environment.NewLine
            Next
        End If
        'Set Parameters
        sqlString &= Environment.NewLine
        If whereParams IsNot Nothing Then
            For Each k As String In whereParams.Keys
                ' Single quotes are doubled. Example: key "@t" with value "O'Neil" gives "Set @t =
                ' N'O''Neil';". Every parameter becomes text in the script.
                sqlString &= "Set " & k & " = N'" & Convert.ToString(whereParams(k)).Replace("'", "''") & "';" & Environment.NewLine
            Next
        End If

        sqlString &= Environment.NewLine & GetRecordSQLString(myobject, "main", selectString, whereString, orderbystring, groupbystring, havingstring, enforceAccess) & ";"

        Return sqlString
    End Function

    ''' <summary>
    ''' Returns the vwObject row with this ID, or Nothing when the row is missing or not visible to
    ''' the user.
    ''' </summary>
    Public Function GetObject(ByVal ID As Integer) As DataRow

        Dim whereString As New List(Of String)
        whereString.Add("ID=@ID")
        Dim whereParams As New Hashtable
        whereParams.Add("@ID", ID)

        Dim dt As DataTable = GetObjects("*", String.Join(" And ", whereString.ToArray), whereParams)
        If dt.Rows.Count > 0 Then
            Return dt.Rows(0)
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Finds the object's name first, then reads the record through GetObjectRecords, so the same
    ''' access filter applies. Returns Nothing if either the object or the record is missing or
    ''' filtered out.
    ''' </summary>
    Public Function GetObjectRecordByID(ByVal objectID As Integer, ByVal recordID As Integer) As DataRow
        Dim whereString As New List(Of String)
        Dim whereParams As New Hashtable

        whereString.Add("id=@id")
        whereParams.Add("@id", objectID)

        Dim o As New Objects(_connectionString, _currentuserID)
        Dim dt As DataTable = o.GetObjects("*", String.Join(" And ", whereString.ToArray), whereParams)

        If dt.Rows.Count > 0 Then
            Dim dtObjectRecords As DataTable

            whereString = New List(Of String)
            whereString.Add("id=@id")
            whereParams = New Hashtable
            whereParams.Add("@id", recordID)

            dtObjectRecords = GetObjectRecords(dt.Rows(0)("name").ToString, "*", String.Join(" And ", whereString.ToArray), whereParams)

            If dtObjectRecords.Rows.Count > 0 Then
                Return dtObjectRecords.Rows(0)
            End If
        End If

        Return Nothing
    End Function
End Class
