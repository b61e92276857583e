Imports System.Data.SqlClient
Imports Core.Libraries

''' <summary>
''' Data-access class for report records. List and single-row reads go through
''' Objects.GetObjectRecords for the "Report" object. Key lookups, duplicate checks, inserts,
''' updates and deletes run their own SQL on one shared connection, which each method opens and
''' closes itself.
''' </summary>
Public Class Reports
    Inherits BaseBal

#Region " Properties "
    ''' <summary>
    ''' One connection serves every method on the instance. Each method opens it and closes it
    ''' before returning, so calls on the same instance must not overlap; SqlConnection.Open throws
    ''' if the connection is already open.
    ''' </summary>
    Private _connection As New SqlConnection()
    ''' <summary>
    ''' Kept so that helper objects such as Objects are built against the same database.
    ''' </summary>
    Private _connectionString As String = ""
    ''' <summary>
    ''' Written as owner, creator and last modifier on insert, and as last modifier on update.
    ''' </summary>
    Private _currentuserID As Integer = 0
    ''' <summary>
    ''' In seconds; the default of 1200 is 20 minutes. It is set as CommandTimeout on every
    ''' SqlCommand this class creates. It is not passed to GetReports, which runs through Objects.
    ''' </summary>
    Private _SQLCommandTimeout As Integer = 1200
    Public Property SQLCommandTimeout() As Integer
        Get
            Return _SQLCommandTimeout
        End Get
        Set(ByVal value As Integer)
            _SQLCommandTimeout = value
        End Set
    End Property

    ''' <summary>
    ''' AdministratorID and GuestuserID are only stored; no method in this class reads them.
    ''' </summary>
    Private _AdministratorID As Integer = 1
    Public Property AdministratorID() As Integer
        Get
            Return _AdministratorID
        End Get
        Set(ByVal value As Integer)
            _AdministratorID = value
        End Set
    End Property

    Private _GuestuserID As Integer = 1
    Public Property GuestuserID() As Integer
        Get
            Return _GuestuserID
        End Get
        Set(ByVal value As Integer)
            _GuestuserID = value
        End Set
    End Property
#End Region

#Region " Constructors "

    ''' <summary>
    ''' The connection is created here but not opened; each method opens it on demand.
    ''' </summary>
    Public Sub New(ByVal connectionString As String, ByVal currentuserID As Integer)
        MyBase.New()
        Me._connection = New SqlConnection(connectionString)
        Me._connectionString = connectionString
        Me._currentuserID = currentuserID
    End Sub
#End Region

#Region " Methods "

    Public Function GetReports(
                      Optional ByVal selectString As String = "*",
                      Optional ByVal whereString As String = "",
                      Optional ByVal whereParams As Hashtable = Nothing,
                      Optional ByVal orderbystring As String = "",
                      Optional ByVal startRowNumber As Integer = 0,
                      Optional ByVal endRowNumber As Integer = 0
                  ) As DataTable
        Dim myOB As New Objects(_connectionString, _currentuserID)
        Return myOB.GetObjectRecords("Report", selectString, whereString, whereParams, orderbystring, startRowNumber, endRowNumber, "", "")
    End Function
    ''' <summary>
    ''' Returns the first matching row, or Nothing when no report has this ID.
    ''' </summary>
    Public Function GetReport(ByVal ID As Integer) As DataRow
        ' Conditions are collected in a list and joined with " And ", so a single condition passes
        ' through as "ID=@ID".
        Dim listOfWheres As New List(Of String)
        listOfWheres.Add("ID=@ID")
        Dim whereParams As New Hashtable
        whereParams.Add("@ID", ID)
        Dim t As DataTable = GetReports("*", String.Join(" And ", listOfWheres.ToArray()), whereParams)
        If t.Rows.Count > 0 Then
            Return t.Rows(0)
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns only active reports (isActive = 1), sorted by name.
    ''' </summary>
    Public Function GetSelectorReports() As DataTable
        Dim listOfWheres As New List(Of String)
        listOfWheres.Add("isActive=@isActive")
        Dim whereParams As New Hashtable
        whereParams.Add("@isActive", 1)
        Return GetReports("*", String.Join(" And ", listOfWheres.ToArray()), whereParams, "name")
    End Function

    ''' <summary>
    ''' Blank or whitespace-only input returns 0 without querying. A result of 0 also means no
    ''' match, so callers cannot tell the two cases apart. The query reads vwReport rather than the
    ''' Report table.
    ''' </summary>
    Public Function GetIdByGuID(ByVal guID As String) As Integer
        If Len(Trim(guID)) > 0 Then
            Dim selectString As String = "Select id as myid From vwReport Where guID=@guID;"
            _connection.Open()
            Dim cm As SqlCommand = New SqlCommand(selectString, _connection)
            cm.CommandTimeout = _sqlCommandTimeout
            cm.Parameters.Clear()
            cm.Parameters.AddWithValue("@guID", guID)
            Dim dt As New DataTable
            Dim da As New SqlDataAdapter
            da.SelectCommand = cm
            Try
                da.Fill(dt)
            Finally
                _connection.Close()
            End Try
            If dt.Rows.Count > 0 Then
                ' If several rows share the guID, the first row returned wins.
                Return dt.Rows(0)("myid")
            End If
        End If
        Return 0
    End Function
    ''' <summary>
    ''' Works like GetIdByGuID but matches on the exact name. The argument is not trimmed before it
    ''' is sent, so " Sales" with a leading space does not match a stored "Sales".
    ''' </summary>
    Public Function GetIdByName(ByVal name As String) As Integer
        If Len(Trim(name)) > 0 Then
            Dim selectString As String = "Select id as myid From vwReport Where name=@name;"
            Dim dt As New DataTable
            _connection.Open()
            Try
            Dim cm As SqlCommand = New SqlCommand(selectString, _connection)
            cm.CommandTimeout = _sqlCommandTimeout
            cm.Parameters.Clear()
            cm.Parameters.AddWithValue("@name", name)
            Dim da As New SqlDataAdapter
            da.SelectCommand = cm
            da.Fill(dt)
            Finally
            _connection.Close()
            End Try
            If dt.Rows.Count > 0 Then
                Return dt.Rows(0)("myid")
            End If
        End If
        Return 0
    End Function
    ''' <summary>
    ''' Returns the other reports with this name, excluding the row whose id is given. For a report
    ''' not yet saved, pass an id that no row uses so that every same-named report counts.
    ''' </summary>
    Public Function GetDuplicateReports(ByVal id As Integer, _
                                       ByVal name As String) As DataTable
        Dim selectString As String = "Select * From vwReport Where id<>@id And name=@name;"
        Dim dt As New DataTable
        _connection.Open()
        Try
        Dim cm As SqlCommand = New SqlCommand(selectString, _connection)
        cm.CommandTimeout = _sqlCommandTimeout
        cm.Parameters.Clear()
        cm.Parameters.AddWithValue("@id", id)
        cm.Parameters.AddWithValue("@name", name)
        Dim da As New SqlDataAdapter
        da.SelectCommand = cm
        da.Fill(dt)
        Finally
        _connection.Close()
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Inserts the row and reads back its new key. It then passes the stored field values to
    ''' InsertObjectRecordFieldHistories with Nothing as the old values. ownerID, createdByID and
    ''' lastModifiedByID all take the current user; report.OwnerID is not used here.
    ''' </summary>
    Public Function InsertReport(ByVal report As Report) As ReturnItem
        Dim myOB As New Objects(_connectionString, _currentuserID)
        ' Looked up before the insert; it keys the field-value read that follows.
        Dim objectTypeID As Integer = myOB.GetIdByName("Report")
        Dim insertString As String = "Insert Into [Report] " & _
                    "(" & _
                     "name,[description],ownerID,createdByID,lastModifiedByID,label,pluralLabel,url,category,[order],reportviewID" & _
                    ") Values (" &
                            "@name,@description,@ownerID,@createdByID,@lastModifiedByID,@label,@pluralLabel,@url,@category,@order,@reportviewID" & _
                    ");"
        _connection.Open()
        Dim cm As New SqlCommand(insertString, _connection)
        cm.CommandTimeout = _sqlCommandTimeout
        cm.Parameters.Clear()
        cm.Parameters.AddWithValue("@name", report.Name)
        cm.Parameters.AddWithValue("@description", report.Description)
        cm.Parameters.AddWithValue("@ownerID", _currentuserID)
        cm.Parameters.AddWithValue("@createdByID", _currentuserID)
        cm.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
        cm.Parameters.AddWithValue("@label", report.Label)
        cm.Parameters.AddWithValue("@pluralLabel", report.PluralLabel)
        cm.Parameters.AddWithValue("@url", report.URL)
        cm.Parameters.AddWithValue("@category", report.Category)
        cm.Parameters.AddWithValue("@order", report.Order)
        cm.Parameters.AddWithValue("@reportviewID", report.ReportViewID)
        ' SELECT SCOPE_IDENTITY() is appended to the same batch. It therefore returns the identity
        ' created by this INSERT in this scope, and rows added by triggers to other tables do not
        ' change the result.
        cm.CommandText &= "Select SCOPE_IDENTITY();"
        ' SCOPE_IDENTITY returns a decimal, which is converted to Integer here.
        Dim insertedID As Integer
        Try
            insertedID = cm.ExecuteScalar()
        Finally
            _connection.Close()
        End Try
        Dim fieldValues As List(Of Objects.RecordFieldValue) = myOB.GetRecordFieldValue(objectTypeID, insertedID)
        ' Send to Object
        Dim returnItem As ReturnItem = myOB.InsertObjectRecordFieldHistories(fieldValues, Nothing)
        ' Success depends only on insertedID > 0, and the message is always empty.
        Return New ReturnItem(insertedID > 0, "", insertedID)
    End Function
    ''' <summary>
    ''' Captures the record's field data before the update and its field values after it, then hands
    ''' both to InsertObjectRecordFieldHistories. The old snapshot must be taken before the UPDATE
    ''' runs; otherwise both sets would hold the new values.
    ''' </summary>
    Public Function UpdateReport(ByVal report As Report) As ReturnItem
        Dim myOB As New Objects(_connectionString, _currentuserID)
        Dim objectTypeID As Integer = myOB.GetIdByName("Report")
        Dim oldFieldValues As List(Of Objects.RecordObjectData) = _
                myOB.GetRecordObjectData(objectTypeID, report.ID)
        '/ Get Old Field Values
        Dim updateString As String = "Update [Report] Set " & _
                    "name=@name,[description]=@description,ownerID=COALESCE(@ownerID,ownerID),lastModifiedByID=@lastModifiedByID,lastModifiedDate=@lastModifiedDate,label=@label,pluralLabel=@pluralLabel,url=@url,category=@category,[order]=@order,reportviewID=@reportviewID,isActive=@isActive Where ID=@ID;"

        _connection.Open()
        Dim cm As New SqlCommand(updateString, _connection)
        cm.CommandTimeout = _sqlCommandTimeout
        cm.Parameters.Clear()
        ' createdByID and createdDate are not in the statement, so they keep their inserted
        ' values. lastModifiedDate is set to the current UTC time.
        cm.Parameters.AddWithValue("@ID", report.ID)
        cm.Parameters.AddWithValue("@name", report.Name)
        cm.Parameters.AddWithValue("@description", report.Description)
        If report.OwnerID > 0 Then
            cm.Parameters.AddWithValue("@ownerID", report.OwnerID)
        Else
            cm.Parameters.AddWithValue("@ownerID", DBNull.Value)
        End If
        cm.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
        cm.Parameters.AddWithValue("@lastModifiedDate", DateTime.UtcNow)
        cm.Parameters.AddWithValue("@label", report.Label)
        cm.Parameters.AddWithValue("@pluralLabel", report.PluralLabel)
        cm.Parameters.AddWithValue("@url", report.URL)
        cm.Parameters.AddWithValue("@category", report.Category)
        cm.Parameters.AddWithValue("@order", report.Order)
        cm.Parameters.AddWithValue("@reportViewID", report.ReportViewID)
        ' The Boolean is sent as 1 or 0 to match the isActive column.
        cm.Parameters.AddWithValue("@isActive", IIf(report.IsActive, 1, 0))
        Try
            cm.ExecuteNonQuery()
        Finally
            _connection.Close()
        End Try
        Dim fieldValues As List(Of Objects.RecordFieldValue) = myOB.GetRecordFieldValue(objectTypeID, report.ID)
        '/ Get New Field Values
        Dim returnItem As ReturnItem = myOB.InsertObjectRecordFieldHistories(fieldValues, oldFieldValues)
        ' Success reflects only report.ID > 0, not whether any row was changed.
        Return New ReturnItem(report.ID > 0, "", report.ID)
    End Function
    ''' <summary>
    ''' Wraps the single ID in a list so that both delete paths share DeleteReports.
    ''' </summary>
    Public Function DeleteReport(ByVal ID As Integer) As ReturnItem
        Dim listOfIds As New List(Of Integer)
        listOfIds.Add(ID)
        Return DeleteReports(listOfIds)
    End Function
    ''' <summary>
    ''' Deletes every listed report in one statement. An empty list runs nothing and returns
    ''' success. Errors are caught and returned as a failure carrying the exception text, rather
    ''' than thrown.
    ''' </summary>
    Public Function DeleteReports(ByVal IDs As List(Of Integer)) As ReturnItem
        Dim success As Boolean = True
        Dim errorMessage As String = ""
        If IDs.Count > 0 Then
            Dim listOfIds As New List(Of String)
            For Each ID As Integer In IDs
                ' Each Integer is converted to text. For example, IDs 3 and 7 produce "Delete From
                ' [Report] Where ID In (3,7);". Because the values are Integers, only digits and
                ' minus signs reach the SQL text.
                listOfIds.Add(ID)
            Next
            Dim deleteString As String = "Delete From [Report] Where ID In (" & String.Join(",", listOfIds.ToArray()) & ");"
            Try
                _connection.Open()
                Dim cm As New SqlCommand(deleteString, _connection)
                cm.CommandTimeout = _sqlCommandTimeout
                cm.ExecuteNonQuery()
                _connection.Close()
                success = True
            Catch ex As Exception
                errorMessage = ex.ToString
                ' Closes the connection only if it is still open, leaving it ready for the next
                ' call to open.
                If _connection.State = ConnectionState.Open Then
                    _connection.Close()
                End If
                success = False
            End Try
        End If
        Return New ReturnItem(success, errorMessage)
    End Function

#End Region

End Class
