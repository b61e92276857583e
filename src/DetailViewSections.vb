Imports Core.Libraries
Imports System.Data
Imports System.Data.SqlClient

Public Class DetailViewSections
    Inherits BaseBal

#Region "Properties"
    ''' <summary>
    ''' Every method opens this one connection around its command and closes it afterwards, so calls
    ''' on the same instance must not overlap.
    ''' </summary>
    Private _connection As New SqlConnection
    Private _connectionString As String = ""
    Private _currentuserID As Integer = 0
    ''' <summary>
    ''' Applied as CommandTimeout, in seconds, to every command this class builds itself; queries
    ''' that go through Objects do not use it.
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
    ''' <summary>
    ''' The user ID is stored and later written as owner, creator and last modifier on insert, and
    ''' as last modifier on update.
    ''' </summary>
    Public Sub New(ByVal connectionString As String, ByVal currentuserID As Integer)
        _connection = New SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID
    End Sub
#End Region

#Region "Get"
    Public Function GetDetailViewSections(Optional ByVal selectString As String = "*", Optional ByVal whereString As String = "", Optional ByVal whereParams As Hashtable = Nothing, Optional ByVal orderbystring As String = "", Optional ByVal startRowNumber As Integer = 0, Optional ByVal endRowNumber As Integer = 0) As DataTable

        Dim objects As New Objects(_connectionString, _currentuserID)
        Return objects.GetObjectRecords("DetailViewSection", selectString, whereString, whereParams, orderbystring, startRowNumber, endRowNumber, "", "")

    End Function

    Public Function GetDetailViewSection(ByVal ID As Integer) As DataRow

        Dim dt As DataTable
        Dim wherestring As List(Of String) = New List(Of String)
        wherestring.Add("ID=@ID")
        Dim whereargs As Hashtable = New Hashtable
        whereargs.Add("@ID", ID)

        dt = GetDetailViewSections(, String.Join(" And ", wherestring.ToArray), whereargs)
        If dt.Rows.Count > 0 Then
            Return dt.Rows(0)
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Returns only rows with isActive = 1, sorted by name, using the same parameterised filter
    ''' pattern as GetDetailViewSection.
    ''' </summary>
    Public Function GetSelectorDetailViewSections() As DataTable

        Dim wherestring As List(Of String) = New List(Of String)
        wherestring.Add("isActive=@isActive")
        Dim whereargs As Hashtable = New Hashtable
        whereargs.Add("@isActive", 1)

        Return GetDetailViewSections(, String.Join(" And ", wherestring.ToArray), whereargs, "name")

    End Function

    ''' <summary>
    ''' An empty or whitespace-only guID returns 0 without querying. A guID that matches no row also
    ''' returns 0, so callers cannot tell these two cases apart.
    ''' </summary>
    Public Function GetIdByGuID(ByVal guID As String) As Integer

        If Len(Trim(guID)) > 0 Then

            Dim sql As String
            Dim cmd As SqlCommand
            Dim da As SqlDataAdapter
            Dim dt As DataTable
            ' The alias myid is the column name read back below.
            sql = "Select id as myid From vwDetailViewSection Where guID=@guID;"
            _connection.Open()
            Try
            cmd = New SqlCommand(sql, _connection)
            cmd.CommandTimeout = _sqlCommandTimeout
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@guID", guID)
            dt = New DataTable
            da = New SqlDataAdapter
            da.SelectCommand = cmd
            da.Fill(dt)
            Finally
            _connection.Close()
            End Try
            If dt.Rows.Count > 0 Then
                ' Only the first row is read if more than one row shares the guID.
                Return dt.Rows(0).Item("myid")
            End If

        End If

        Return 0

    End Function

    ''' <summary>
    ''' Finds other sections with the same name for a uniqueness check. The current record is
    ''' excluded by id, so an edited section does not match itself. Passing 0 for a new record
    ''' matches every row with that name whose id is not 0. An empty table means the name is free.
    ''' </summary>
    Public Function GetDuplicateDetailViewSections(ByVal id As Integer, ByVal name As String) As DataTable

        Dim sql As String
        Dim cmd As SqlCommand
        Dim da As SqlDataAdapter
        Dim dt As DataTable
        sql = "Select * From vwDetailViewSection Where id<>@id And name=@name;"
        _connection.Open()
        Try
        cmd = New SqlCommand(sql, _connection)
        cmd.CommandTimeout = _sqlCommandTimeout
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@id", id)
        cmd.Parameters.AddWithValue("@name", name)
        dt = New DataTable
        da = New SqlDataAdapter
        da.SelectCommand = cmd
        da.Fill(dt)
        Finally
        _connection.Close()
        End Try

        Return dt

    End Function
#End Region

#Region "Insert"
    ''' <summary>
    ''' Inserts a new section and returns its new identity in the ReturnItem. Owner, creator and
    ''' last modifier are all set to the current user, whatever the object holds.
    ''' </summary>
    Public Function InsertDetailViewSection(ByVal detailviewsection As DetailViewSection) As ReturnItem

        Dim objects As New Objects(_connectionString, _currentuserID)
        ' The object type ID is looked up before the insert because the history call below needs
        ' it together with the new record ID.
        Dim objectID As Integer = objects.GetIdByName("DetailViewSection")
        Dim _id As Integer
        Dim sql As String
        Dim cmd As SqlCommand

        sql = "Insert Into [DetailViewSection] (name,[description],ownerID,createdByID,lastModifiedByID,label,detailViewID,[order],orderFlow,numberOfColumns,headerVisible) Values (@name,@description,@ownerID,@createdByID,@lastModifiedByID,@label,@detailViewID,@order,@orderFlow,@numberOfColumns,@headerVisible);"

        _connection.Open()
        Try
        cmd = New SqlCommand(sql, _connection)
        cmd.CommandTimeout = _sqlCommandTimeout
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@name", detailviewsection.Name)
        cmd.Parameters.AddWithValue("@description", detailviewsection.Description)
        cmd.Parameters.AddWithValue("@ownerID", _currentuserID)
        cmd.Parameters.AddWithValue("@createdByID", _currentuserID)
        cmd.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
        cmd.Parameters.AddWithValue("@label", detailviewsection.Label)
        ' A DetailViewID, Order or NumberOfColumns of zero or less is stored as NULL rather than
        ' 0.
        If detailviewsection.DetailViewID > 0 Then
            cmd.Parameters.AddWithValue("@detailViewID", detailviewsection.DetailViewID)
        Else
            cmd.Parameters.AddWithValue("@detailViewID", System.DBNull.Value)
        End If
        If detailviewsection.Order > 0 Then
            cmd.Parameters.AddWithValue("@order", detailviewsection.Order)
        Else
            cmd.Parameters.AddWithValue("@order", System.DBNull.Value)
        End If
        cmd.Parameters.AddWithValue("@orderFlow", detailviewsection.OrderFlow)
        If detailviewsection.NumberOfColumns > 0 Then
            cmd.Parameters.AddWithValue("@numberOfColumns", detailviewsection.NumberOfColumns)
        Else
            cmd.Parameters.AddWithValue("@numberOfColumns", System.DBNull.Value)
        End If
        ' The Boolean is stored as 1 or 0 in the column.
        cmd.Parameters.AddWithValue("@headerVisible", IIf(detailviewsection.HeaderVisible, 1, 0))

        ' SCOPE_IDENTITY is appended to the same batch, so the identity read comes from this
        ' insert's scope. ExecuteScalar's result is converted implicitly to Integer.
        cmd.CommandText += "Select SCOPE_IDENTITY();"
        _id = cmd.ExecuteScalar()
        Finally
        _connection.Close()
        End Try

        'Add RecordFieldHistory
        Dim objects_fieldvalues As List(Of Objects.RecordFieldValue) = objects.GetRecordFieldValue(objectID, _id)
        ' Old values are passed as Nothing because a new record has no earlier state. The history
        ' result is not checked, so a history failure does not change the value returned.
        Dim result_history As ReturnItem = objects.InsertObjectRecordFieldHistories(objects_fieldvalues, Nothing)

        ' Success means only that a positive identity came back. For example, an insert that
        ' yields identity 42 returns success with 42.
        Return New ReturnItem(_id > 0, "", _id)

    End Function
#End Region

#Region "Update"
    ''' <summary>
    ''' Overwrites every editable column of the section identified by detailviewsection.ID, then
    ''' records field history by comparing old and new values.
    ''' </summary>
    Public Function UpdateDetailViewSection(ByVal detailviewsection As DetailViewSection) As ReturnItem

        Dim objects As New Objects(_connectionString, _currentuserID)
        Dim objectID As Integer = objects.GetIdByName("DetailViewSection")

        'Get old field values for audit trail purposes
        Dim objects_oldvalues As List(Of Objects.RecordObjectData) = objects.GetRecordObjectData(objectID, detailviewsection.ID)

        Dim sql As String
        Dim cmd As SqlCommand

        'UPDATE RECORD
        sql = "Update [DetailViewSection] Set name=@name,[description]=@description,ownerID=COALESCE(@ownerID,ownerID),lastModifiedByID=@lastModifiedByID,lastModifiedDate=@lastModifiedDate,label=@label,detailViewID=@detailViewID,[order]=@order,orderFlow=@orderFlow,numberOfColumns=@numberOfColumns,headerVisible=@headerVisible,isActive=@isActive Where ID=@ID;"

        _connection.Open()
        Try
        cmd = New SqlCommand(sql, _connection)
        cmd.CommandTimeout = _sqlCommandTimeout
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@ID", detailviewsection.ID)
        cmd.Parameters.AddWithValue("@name", detailviewsection.Name)
        cmd.Parameters.AddWithValue("@description", detailviewsection.Description)
        If detailviewsection.OwnerID > 0 Then
            cmd.Parameters.AddWithValue("@ownerID", detailviewsection.OwnerID)
        Else
            cmd.Parameters.AddWithValue("@ownerID", System.DBNull.Value)
        End If
        cmd.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
        ' The modification time is stamped in UTC on the application side, not by the database.
        cmd.Parameters.AddWithValue("@lastModifiedDate", Date.UtcNow)
        cmd.Parameters.AddWithValue("@label", detailviewsection.Label)
        ' The NULL-for-nonpositive rules here match those in InsertDetailViewSection.
        If detailviewsection.DetailViewID > 0 Then
            cmd.Parameters.AddWithValue("@detailViewID", detailviewsection.DetailViewID)
        Else
            cmd.Parameters.AddWithValue("@detailViewID", System.DBNull.Value)
        End If
        If detailviewsection.Order > 0 Then
            cmd.Parameters.AddWithValue("@order", detailviewsection.Order)
        Else
            cmd.Parameters.AddWithValue("@order", System.DBNull.Value)
        End If
        cmd.Parameters.AddWithValue("@orderFlow", detailviewsection.OrderFlow)
        If detailviewsection.NumberOfColumns > 0 Then
            cmd.Parameters.AddWithValue("@numberOfColumns", detailviewsection.NumberOfColumns)
        Else
            cmd.Parameters.AddWithValue("@numberOfColumns", System.DBNull.Value)
        End If
        cmd.Parameters.AddWithValue("@headerVisible", IIf(detailviewsection.HeaderVisible, 1, 0))
        cmd.Parameters.AddWithValue("@isActive", IIf(detailviewsection.IsActive, 1, 0))
        cmd.ExecuteNonQuery()
        Finally
        _connection.Close()
        End Try

        'Add RecordFieldHistory
        Dim objects_fieldvalues As List(Of Objects.RecordFieldValue) = objects.GetRecordFieldValue(objectID, detailviewsection.ID)
        Dim result_history As ReturnItem = objects.InsertObjectRecordFieldHistories(objects_fieldvalues, objects_oldvalues)

        ' Success reflects only that the ID was positive, not that a row was actually updated.
        Return New ReturnItem(detailviewsection.ID > 0, "", detailviewsection.ID)

    End Function
#End Region

#Region "Delete"
    ''' <summary>
    ''' Wraps the single ID in a list so both delete paths share one code path.
    ''' </summary>
    Public Function DeleteDetailViewSection(ByVal ID As Integer) As ReturnItem

        Dim IDs As List(Of Integer) = New List(Of Integer)
        IDs.Add(ID)
        Return DeleteDetailViewSections(IDs)

    End Function

    ''' <summary>
    ''' An empty list issues no query and reports success with an empty message.
    ''' </summary>
    Public Function DeleteDetailViewSections(ByVal IDs As List(Of Integer)) As ReturnItem

        Dim success As Boolean = True
        Dim message As String = ""
        If IDs.Count > 0 Then
            Dim lst As List(Of String) = New List(Of String)
            For Each s As Integer In IDs
                lst.Add(s)
            Next
            Dim sql As String
            Dim cmd As SqlCommand
            ' The IDs are integers, so the IN list contains only digits and commas. For example,
            ' {3, 7} becomes "ID In (3,7)".
            sql = "Delete From [DetailViewSection] Where ID In (" + String.Join(",", lst.ToArray) + ");"
            Try

                _connection.Open()
                cmd = New SqlCommand(sql, _connection)
                cmd.CommandTimeout = _sqlCommandTimeout
                cmd.ExecuteNonQuery()
                _connection.Close()
                success = True

            Catch excpt As Exception
                message = excpt.ToString
                If _connection.State = ConnectionState.Open Then
                    _connection.Close()
                End If
                success = False
            End Try
        End If

        Return New ReturnItem(success, message)

    End Function
#End Region

End Class
