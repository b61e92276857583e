Imports System.Web
Imports System.Data.SqlClient
Imports Core.Libraries
Imports Core.Enums
''' <summary>
''' Reads and writes saved list views, with their group-access links and field assignments, in SQL
''' Server for one user. Every method shares the one SqlConnection built in the constructor, opening
''' it around a single command and closing it again, so calls on one instance must not overlap.
''' General reads go through the Objects component's generic record query. Lookups by GUID,
''' component, object or default query vwListView directly and wrap the found ID in a ListView
''' object. Inserts and updates write the row and then pass its field values to Objects to record
''' history, while access checks combine a permission test with ownership, public visibility and
''' group membership.
''' </summary>
Public Class ListViews : Inherits Libraries.BaseBal

#Region "Constructors"
    ''' <summary>
    ''' The connection string is kept beside the connection because several methods build other
    ''' components (Objects, Criterias, User, Users) from it. The user ID becomes creator, modifier
    ''' and owner on writes and decides the result of HasListViewAccess.
    ''' </summary>
    Public Sub New(ByVal connectionString As String, ByVal currentuserID As Integer)
        _connection = New SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID
    End Sub
#End Region

#Region "Properties"
    ''' <summary>
    ''' The constructor replaces this initial connection before any method can use it.
    ''' </summary>
    Private _connection As New SqlConnection
    Private _connectionString As String = ""
    Private _currentuserID As Integer = 0
    ''' <summary>
    ''' CommandTimeout is in seconds, so every command built here may run for up to 1200 seconds,
    ''' twenty minutes, unless a caller changes this value first.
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
    Public Property AdministratorID() As Integer
        Get
            Return _administratorID
        End Get
        Set(ByVal value As Integer)
            _administratorID = value
        End Set
    End Property

    Private _guestuserID As Integer = 1
    Public Property GuestuserID() As Integer
        Get
            Return _guestuserID
        End Get
        Set(ByVal value As Integer)
            _guestuserID = value
        End Set
    End Property
#End Region

#Region "Methods"
    ''' <summary>
    ''' Passes everything through to Objects.GetObjectRecords for the ListView object: select list,
    ''' where clause, parameter table, ordering and row range. Zero start and end rows are passed on
    ''' as they are, so any paging rule for them belongs to that method. Callers put @-named
    ''' placeholders in whereString and supply their values in whereParams, so values never become
    ''' part of the SQL text.
    ''' </summary>
    Public Function GetListViews(Optional ByVal selectString As String = "*", Optional ByVal whereString As String = "", Optional ByVal whereParams As Hashtable = Nothing, Optional ByVal orderbystring As String = "", Optional ByVal startRowNumber As Integer = 0, Optional ByVal endRowNumber As Integer = 0) As DataTable
        Dim myObjectsBal As New Bals.Objects(_connectionString, _currentuserID)
        Return myObjectsBal.GetObjectRecords("ListView", selectString, whereString, whereParams, orderbystring, startRowNumber, endRowNumber, "", "")
    End Function
    ''' <summary>
    ''' Builds a one-condition filter on ID and returns the first matching row, or Nothing when no
    ''' list view has that ID.
    ''' </summary>
    Public Function GetListView(ByVal ID As Integer) As DataRow
        Dim aListViews As DataTable
        Dim wheres As New List(Of String)
        Dim whereparams As New Hashtable
        wheres.Add("ID=@ID") : whereparams.Add("@ID", ID)
        aListViews = GetListViews("*", String.Join(" And ", wheres.ToArray), whereparams)
        If aListViews.Rows.Count > 0 Then Return aListViews.Rows(0)
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns only active list views, sorted by name. The flag is sent as the parameter value 1
    ''' rather than written into the SQL.
    ''' </summary>
    Public Function GetSelectorListViews() As DataTable
        Dim wheres As New List(Of String)
        Dim whereparams As New Hashtable
        wheres.Add("isActive=@isActive") : whereparams.Add("@isActive", 1)
        Return Me.GetListViews("*", String.Join(" And ", wheres.ToArray), whereparams, "name")
    End Function
    ''' <summary>
    ''' Returns 0 when the GUID is blank or only whitespace, in which case no query runs. It also
    ''' returns 0 when no row matches, so 0 means not found in both cases. A Nothing argument counts
    ''' as blank because the VB runtime's Trim and Len treat Nothing as an empty string. Only the
    ''' first matching row's ID is read.
    ''' </summary>
    Public Function GetIdByGuID(ByVal guID As String) As Integer
        Dim myCmd As SqlCommand
        Dim myAdapter As SqlDataAdapter
        Dim myTable As DataTable
        Dim mySql As String
        If Len(Trim(guID)) > 0 Then
            mySql = "Select id as myid From vwListView Where guID=@guID;"
            _connection.Open()
            Try
            myCmd = New SqlCommand(mySql, _connection)
            myCmd.CommandTimeout = _sqlCommandTimeout
            myCmd.Parameters.Clear()
            myCmd.Parameters.AddWithValue("@guID", guID)
            myTable = New DataTable
            myAdapter = New SqlDataAdapter
            myAdapter.SelectCommand = myCmd
            myAdapter.Fill(myTable)
            Finally
            _connection.Close()
            End Try
            If myTable.Rows.Count > 0 Then Return CType(myTable.Rows(0)("myid"), Integer)
        End If
        Return 0
    End Function
    ''' <summary>
    ''' Finds a list view by component and by vwListView's object__Name column. A ListView always
    ''' comes back: one loaded from the found ID, or one built from only the connection string and
    ''' user ID when no query ran or nothing matched. Callers must therefore inspect the object
    ''' rather than test for Nothing.
    ''' </summary>
    Public Function GetComponentListViewByObjectName(ByVal componentID As Integer, ByVal objectName As String) As Bals.ListView
        Dim myCmd As SqlCommand
        Dim myAdapter As SqlDataAdapter
        Dim myTable As DataTable
        Dim mySql As String
        ' Both conditions must hold before any query runs. A Nothing objectName counts as blank,
        ' as in GetIdByGuID.
        If componentID > 0 And Len(Trim(objectName)) > 0 Then
            mySql = "Select id as myid From vwListView Where componentID=@componentID And object__Name=@objectName;"
            _connection.Open()
            Try
            myCmd = New SqlCommand(mySql, _connection)
            myCmd.CommandTimeout = _sqlCommandTimeout
            myCmd.Parameters.Clear()
            myCmd.Parameters.AddWithValue("@componentID", componentID)
            myCmd.Parameters.AddWithValue("@objectName", objectName)
            myTable = New DataTable
            myAdapter = New SqlDataAdapter
            myAdapter.SelectCommand = myCmd
            myAdapter.Fill(myTable)
            Finally
            _connection.Close()
            End Try
            If myTable.Rows.Count > 0 Then Return New ListView(CType(myTable.Rows(0)("myid"), Integer), _connectionString, _currentuserID)
        End If
        Return New Bals.ListView(_connectionString, _currentuserID)
    End Function
    ''' <summary>
    ''' Picks one active system list view for the object. Because Top 1 has no Order By, which view
    ''' comes back when several qualify is left to SQL Server. An objectID of 0 or below skips the
    ''' query and returns an unloaded ListView.
    ''' </summary>
    Public Function GetLookupListView(ByVal objectID As Integer) As Bals.ListView
        Dim myCmd As SqlCommand
        Dim myAdapter As SqlDataAdapter
        Dim myTable As DataTable
        Dim mySql As String
        If objectID > 0 Then
            mySql = "Select Top 1 id as myid From vwListView Where objectID=@objectID And IsSystem=1 And isActive=1;"
            _connection.Open()
            Try
            myCmd = New SqlCommand(mySql, _connection)
            myCmd.CommandTimeout = _sqlCommandTimeout
            myCmd.Parameters.Clear()
            myCmd.Parameters.AddWithValue("@objectID", objectID)
            myTable = New DataTable
            myAdapter = New SqlDataAdapter
            myAdapter.SelectCommand = myCmd
            myAdapter.Fill(myTable)
            Finally
            _connection.Close()
            End Try
            If myTable.Rows.Count > 0 Then Return New ListView(CType(myTable.Rows(0)("myid"), Integer), _connectionString, _currentuserID)
        End If
        Return New Bals.ListView(_connectionString, _currentuserID)
    End Function
    ''' <summary>
    ''' Returns the other list views of the same object that have exactly the same name, leaving out
    ''' the view whose ID is given, so checking a record before saving does not match it against
    ''' itself. Example: renaming view 7 of object 3 to "Open" returns view 9 if view 9 of object 3
    ''' is also named "Open", but never view 7. For a record not yet saved, pass an ID not present
    ''' in the table, such as 0. An empty table means the name is free.
    ''' </summary>
    Public Function GetDuplicateListViews(ByVal id As Integer, ByVal objectID As String, ByVal name As String) As DataTable
        Dim myCmd As SqlCommand
        Dim myAdapter As SqlDataAdapter
        Dim myTable As DataTable
        Dim mySql As String = "Select * From vwListView Where id<>@id And objectID=@objectID And name=@name;"
        _connection.Open()
        Try
        myCmd = New SqlCommand(mySql, _connection)
        myCmd.CommandTimeout = _sqlCommandTimeout
        myCmd.Parameters.Clear()
        myCmd.Parameters.AddWithValue("@id", id)
        myCmd.Parameters.AddWithValue("@objectID", objectID)
        myCmd.Parameters.AddWithValue("@name", name)
        myTable = New DataTable
        myAdapter = New SqlDataAdapter
        myAdapter.SelectCommand = myCmd
        myAdapter.Fill(myTable)
        Finally
        _connection.Close()
        End Try
        Return myTable
    End Function
    ''' <summary>
    ''' IsNull(ComponentID,0) lets componentID 0 select among views with a null ComponentID, which
    ''' is what InsertListView stores when the component is 0 or below. Example: objectID 5 with
    ''' componentID 0 finds the view of object 5 that has a null or zero ComponentID and IsDefault
    ''' 1. When no default exists, an unloaded ListView is returned.
    ''' </summary>
    Public Function GetDefaultListView(ByVal objectID As Integer, ByVal componentID As Integer) As ListView
        Dim myCmd As SqlCommand
        Dim myAdapter As SqlDataAdapter
        Dim myTable As DataTable
        Dim mySql As String = "Select id as myid From vwListView Where ObjectID=@ObjectID And IsNull(ComponentID,0)=@ComponentID And IsDefault=@IsDefault;"
        _connection.Open()
        Try
        myCmd = New SqlCommand(mySql, _connection)
        myCmd.CommandTimeout = _sqlCommandTimeout
        myCmd.Parameters.Clear()
        myCmd.Parameters.AddWithValue("@ObjectID", objectID)
        myCmd.Parameters.AddWithValue("@componentID", componentID)
        myCmd.Parameters.AddWithValue("@IsDefault", 1)
        myTable = New DataTable
        myAdapter = New SqlDataAdapter
        myAdapter.SelectCommand = myCmd
        myAdapter.Fill(myTable)
        Finally
        _connection.Close()
        End Try
        If myTable.Rows.Count > 0 Then Return New ListView(CType(myTable.Rows(0)("myid"), Integer), _connectionString, _currentuserID)
        Return New Bals.ListView(_connectionString, _currentuserID)
    End Function
    ''' <summary>
    ''' Hands the view's CriteriaID to Criterias.GetEvaluatedCriteria and returns that method's
    ''' string unchanged. Because wheres and whereparams are ByRef, any lists that method hands back
    ''' replace the caller's own.
    ''' </summary>
    Public Function GetCriteriaConditions(ByVal listview As ListView, ByRef wheres As List(Of String), ByRef whereparams As Hashtable) As String
        Dim Criterias As New Criterias(_connectionString, _currentuserID)
        Return Criterias.GetEvaluatedCriteria(listview.CriteriaID, wheres, whereparams)
    End Function
    ''' <summary>
    ''' Owner, creator and last modifier are all set to the current user, whatever the passed object
    ''' holds. IDs, RecordPerPage and OrderByFieldID that are 0 or below are stored as NULL rather
    ''' than 0. After the insert, the new row's field values are read back through Objects and
    ''' written as history, with Nothing passed as the prior data because no earlier version exists.
    ''' </summary>
    Public Function InsertListView(ByVal listview As ListView) As Libraries.ReturnItem
        Dim myCmd As SqlCommand
        Dim myReturn As ReturnItem
        Dim myRecordID As Integer
        Dim myObjectsBal As New Bals.Objects(_connectionString, _currentuserID)
        ' The ListView object's own ID in the Objects catalogue is found by name. It is needed to
        ' read back the saved record's field values for history.
        Dim myNewObjectID As Integer = myObjectsBal.GetIdByName("ListView")
        Dim myNewRecordFieldValues As List(Of Bals.Objects.RecordFieldValue)

        Dim mySql As String = "Insert Into [ListView] " _
        & "(name,[description],ownerID,createdByID,lastModifiedByID,objectID,criteriaID,componentID,componentCallCenterID,label,isdefault,issystem,ispublic,recordPerPage,orderByFieldID,orderByArrangement) " _
        & "Values " _
        & "(@name,@description,@ownerID,@createdByID,@lastModifiedByID,@objectID,@criteriaID,@componentID,@componentCallCenterID,@label,@isdefault,@issystem,@ispublic,@recordPerPage,@orderByFieldID,@orderByArrangement);"

        _connection.Open()
        Try
        myCmd = New SqlCommand(mySql, _connection)
        myCmd.CommandTimeout = _sqlCommandTimeout
        myCmd.Parameters.Clear()
        myCmd.Parameters.AddWithValue("@name", listview.Name)
        myCmd.Parameters.AddWithValue("@description", listview.Description)
        myCmd.Parameters.AddWithValue("@ownerID", _currentuserID)
        myCmd.Parameters.AddWithValue("@createdByID", _currentuserID)
        myCmd.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
        ' Each ID that is 0 or below is sent as DBNull, so the column holds NULL.
        ' GetDefaultListView and SetDefaultListView map a null ComponentID back to 0 with IsNull.
        If listview.ObjectID > 0 Then myCmd.Parameters.AddWithValue("@objectID", listview.ObjectID) Else myCmd.Parameters.AddWithValue("@objectID", DBNull.Value)
        If listview.CriteriaID > 0 Then myCmd.Parameters.AddWithValue("@criteriaID", listview.CriteriaID) Else myCmd.Parameters.AddWithValue("@criteriaID", DBNull.Value)
        If listview.ComponentID > 0 Then myCmd.Parameters.AddWithValue("@componentID", listview.ComponentID) Else myCmd.Parameters.AddWithValue("@componentID", DBNull.Value)
        If listview.ComponentCallCenterID > 0 Then myCmd.Parameters.AddWithValue("@componentCallCenterID", listview.ComponentCallCenterID) Else myCmd.Parameters.AddWithValue("@componentCallCenterID", DBNull.Value)
        myCmd.Parameters.AddWithValue("@label", listview.Label)
        ' IIf returns Object, so each Boolean is sent as the integer 1 or 0.
        myCmd.Parameters.AddWithValue("@isdefault", IIf(listview.IsDefault, 1, 0))
        myCmd.Parameters.AddWithValue("@issystem", IIf(listview.IsSystem, 1, 0))
        myCmd.Parameters.AddWithValue("@ispublic", IIf(listview.IsPublic, 1, 0))
        If listview.RecordPerPage > 0 Then myCmd.Parameters.AddWithValue("@recordPerPage", listview.RecordPerPage) Else myCmd.Parameters.AddWithValue("@recordPerPage", DBNull.Value)
        If listview.OrderByFieldID > 0 Then myCmd.Parameters.AddWithValue("@orderByFieldID", listview.OrderByFieldID) Else myCmd.Parameters.AddWithValue("@orderByFieldID", DBNull.Value)
        myCmd.Parameters.AddWithValue("@orderByArrangement", listview.OrderByArrangement)
        ' Appending Select SCOPE_IDENTITY() to the same batch returns the identity created by this
        ' Insert in this scope, not one created by any other session. ExecuteScalar gets that
        ' numeric value, and CType converts it to Integer.
        myCmd.CommandText = myCmd.CommandText & "Select SCOPE_IDENTITY();"
        myRecordID = CType(myCmd.ExecuteScalar, Integer)
        Finally
            _connection.Close()
        End Try

        ' Reading back after the write means history records the values as stored, including the
        ' NULLs chosen above.
        myNewRecordFieldValues = myObjectsBal.GetRecordFieldValue(myNewObjectID, myRecordID) 'record each field of this record
        myReturn = myObjectsBal.InsertObjectRecordFieldHistories(myNewRecordFieldValues, Nothing)
        ' Success means the insert produced an ID above zero, and that ID is carried in the
        ' returned item.
        Return New Libraries.ReturnItem(myRecordID > 0, "", myRecordID)
    End Function
    ''' <summary>
    ''' Rewrites every column from the passed object, sets lastModifiedDate to the current UTC time
    ''' and the modifier to the current user, and can also change IsActive, which InsertListView
    ''' does not set. Old and new field data are both handed to Objects so the history can pair each
    ''' new value with the one it replaced.
    ''' </summary>
    Public Function UpdateListView(ByVal listview As ListView) As Libraries.ReturnItem
        Dim myCmd As SqlCommand
        Dim myReturn As ReturnItem
        Dim myObjectsBal As New Bals.Objects(_connectionString, _currentuserID)
        Dim myOldObjectID As Integer = myObjectsBal.GetIdByName("ListView")
        Dim myNewRecordFieldValues As List(Of Bals.Objects.RecordFieldValue)
        ' Must run before the Update below, because it captures the values the Update is about to
        ' overwrite.
        Dim myOldRecordObjectData As List(Of Bals.Objects.RecordObjectData) = myObjectsBal.GetRecordObjectData(myOldObjectID, listview.ID)

        Dim mySql As String = "Update [ListView] Set " _
        & "name=@name,[description]=@description,ownerID=IsNull(@ownerID,ownerID),lastModifiedByID=@lastModifiedByID,lastModifiedDate=@lastModifiedDate,objectID=@objectID," _
        & "criteriaID=@criteriaID,componentID=@componentID,componentCallCenterID=@componentCallCenterID,label=@label,isdefault=@isdefault,issystem=@issystem," _
        & "ispublic=@ispublic,recordPerPage=@recordPerPage,orderByFieldID=@orderByFieldID,orderByArrangement=@orderByArrangement,isActive=@isActive " _
        & "Where ID=@ID;"

        _connection.Open()
        Try
        myCmd = New SqlCommand(mySql, _connection)
        myCmd.CommandTimeout = _sqlCommandTimeout
        myCmd.Parameters.Clear()
        myCmd.Parameters.AddWithValue("@ID", listview.ID)
        myCmd.Parameters.AddWithValue("@name", listview.Name)
        myCmd.Parameters.AddWithValue("@description", listview.Description)
        If listview.OwnerID > 0 Then myCmd.Parameters.AddWithValue("@ownerID", listview.OwnerID) Else myCmd.Parameters.AddWithValue("@ownerID", DBNull.Value)
        myCmd.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
        ' Stored in UTC, so the saved modification time does not depend on the server's local time
        ' zone.
        myCmd.Parameters.AddWithValue("@lastModifiedDate", Date.UtcNow)
        If listview.ObjectID > 0 Then myCmd.Parameters.AddWithValue("@objectID", listview.ObjectID) Else myCmd.Parameters.AddWithValue("@objectID", DBNull.Value)
        If listview.CriteriaID > 0 Then myCmd.Parameters.AddWithValue("@criteriaID", listview.CriteriaID) Else myCmd.Parameters.AddWithValue("@criteriaID", DBNull.Value)
        If listview.ComponentID > 0 Then myCmd.Parameters.AddWithValue("@componentID", listview.ComponentID) Else myCmd.Parameters.AddWithValue("@componentID", DBNull.Value)
        If listview.ComponentCallCenterID > 0 Then myCmd.Parameters.AddWithValue("@componentCallCenterID", listview.ComponentCallCenterID) Else myCmd.Parameters.AddWithValue("@componentCallCenterID", DBNull.Value)
        myCmd.Parameters.AddWithValue("@label", listview.Label)
        myCmd.Parameters.AddWithValue("@isdefault", IIf(listview.IsDefault, 1, 0))
        myCmd.Parameters.AddWithValue("@issystem", IIf(listview.IsSystem, 1, 0))
        myCmd.Parameters.AddWithValue("@ispublic", IIf(listview.IsPublic, 1, 0))
        If listview.RecordPerPage > 0 Then myCmd.Parameters.AddWithValue("@recordPerPage", listview.RecordPerPage) Else myCmd.Parameters.AddWithValue("@recordPerPage", DBNull.Value)
        If listview.OrderByFieldID > 0 Then myCmd.Parameters.AddWithValue("@orderByFieldID", listview.OrderByFieldID) Else myCmd.Parameters.AddWithValue("@orderByFieldID", DBNull.Value)
        myCmd.Parameters.AddWithValue("@orderByArrangement", listview.OrderByArrangement)
        myCmd.Parameters.AddWithValue("@isActive", IIf(listview.IsActive, 1, 0))
        myCmd.ExecuteNonQuery()
        Finally
        _connection.Close()
        End Try

        ' Uses the same object ID and record ID as the snapshot taken above, so the old and new
        ' lists describe the same record.
        myNewRecordFieldValues = myObjectsBal.GetRecordFieldValue(myOldObjectID, listview.ID) 'record each field of this record
        myReturn = myObjectsBal.InsertObjectRecordFieldHistories(myNewRecordFieldValues, myOldRecordObjectData)

        ' The success flag depends only on the passed ID being above zero.
        Return New Libraries.ReturnItem(listview.ID > 0, "", listview.ID)
    End Function
    ''' <summary>
    ''' Deletion is done by the spDeleteListView stored procedure, which receives the view ID and
    ''' the current user's ID. ExecuteScalar reads the first column of the first row it returns as a
    ''' count, and success means that count is above zero. If the procedure returns no rows,
    ''' ExecuteScalar gives Nothing, CType turns that into 0, and the result is a failed item.
    ''' </summary>
    Public Function DeleteListView(ByVal listviewID As Integer) As Libraries.ReturnItem
        Dim myCmd As SqlCommand
        Dim myNewRowsAffected As Integer
        Dim mySql As String = "spDeleteListView"
        _connection.Open()
        Try
        myCmd = New SqlCommand(mySql, _connection)
        myCmd.CommandTimeout = _sqlCommandTimeout
        myCmd.CommandType = CommandType.StoredProcedure
        myCmd.Parameters.Clear()
        myCmd.Parameters.AddWithValue("@listviewID", listviewID)
        myCmd.Parameters.AddWithValue("@userID", _currentuserID)
        myNewRowsAffected = CType(myCmd.ExecuteScalar, Integer)
        Finally
        _connection.Close()
        End Try

        Return New Libraries.ReturnItem(myNewRowsAffected > 0, "", myNewRowsAffected)
    End Function
    Public Function InsertAccesses(ByVal listviewID As Integer, ByVal accesses As List(Of AccessibleTo)) As Libraries.ReturnItem
        Dim myReturn As Boolean = True
        Dim myMessage As String = ""
        Dim myParams As New Hashtable
        If Not accesses Is Nothing AndAlso accesses.Count > 0 Then
            Dim myTotalCountingEach As Integer = 0
            Dim mySql As String = ""
            For Each i As Bals.ListViews.AccessibleTo In accesses
                myTotalCountingEach = myTotalCountingEach + 1
                ' Selecting from vwGroup means a group ID with no row there inserts nothing. The
                ' Not In test skips groups already linked to the view, and because statements run
                ' in order, a group listed twice is inserted only once: the second statement sees
                ' the row the first one added.
                mySql = mySql & "Insert Into [ListViewAccess] (createdByID,lastModifiedByID,listviewID,groupID) Select @createdByID,@lastModifiedByID,@listviewID,ID From vwGroup " _
                & "Where ID In (@groupID" & myTotalCountingEach & ") And ID Not In (Select groupID From vwListViewAccess Where listviewID=@listviewID);"
                myParams.Add("@groupID" & myTotalCountingEach, i.GroupID)
            Next

            Try
                _connection.Open()
                Dim myCmd As New SqlCommand(mySql, _connection)
                myCmd.CommandTimeout = _sqlCommandTimeout
                myCmd.Parameters.Clear()
                If Not myParams Is Nothing Then
                    For Each myKey As String In myParams.Keys
                        myCmd.Parameters.AddWithValue(myKey, myParams(myKey))
                    Next
                End If
                ' These shared parameters are added once, after the loop, because every statement
                ' in the batch refers to the same names.
                myCmd.Parameters.AddWithValue("@createdByID", _currentuserID)
                myCmd.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
                myCmd.Parameters.AddWithValue("@listviewID", listviewID)
                myCmd.ExecuteNonQuery()
                _connection.Close()
                myReturn = True
            Catch ex As Exception
                myMessage = ex.ToString
                If _connection.State = ConnectionState.Open Then _connection.Close()
                myReturn = False
            End Try
        End If
        Return New Libraries.ReturnItem(myReturn, myMessage)
    End Function
    ''' <summary>
    ''' Removes every group link of the view. InsertAccesses only adds links that are missing, so
    ''' replacing a view's group set means calling this first and then inserting the new list. A
    ''' view with no links is not an error: the delete simply affects no rows.
    ''' </summary>
    Public Function DeleteAllAccesses(ByVal listviewID As Integer) As Libraries.ReturnItem
        Dim myReturn As Boolean = True
        Dim myMessage As String = ""
        Dim mySql As String = "Delete From [ListViewAccess] Where listviewID=@listviewID;"
        Try
            _connection.Open()
            Dim myCmd As New SqlCommand(mySql, _connection)
            myCmd.CommandTimeout = _sqlCommandTimeout
            myCmd.Parameters.AddWithValue("@listviewID", listviewID)
            myCmd.ExecuteNonQuery()
            _connection.Close()
            myReturn = True
        Catch ex As Exception
            myMessage = ex.ToString
            If _connection.State = ConnectionState.Open Then _connection.Close()
            myReturn = False
        End Try
        Return New Libraries.ReturnItem(myReturn, myMessage)
    End Function
    Public Function InsertFields(ByVal listviewID As Integer, ByVal fields As List(Of FieldAssignment)) As Libraries.ReturnItem
        Dim myReturn As Boolean = True
        Dim myMessage As String = ""
        Dim myParams As New Hashtable
        If Not fields Is Nothing AndAlso fields.Count > 0 Then
            Dim myTotalCountingEach As Integer = 0
            Dim mySql As String = ""
            For Each i As Bals.ListViews.FieldAssignment In fields
                myTotalCountingEach = myTotalCountingEach + 1
                mySql = mySql & "Insert Into [ListViewFieldAssignment] (createdByID,lastModifiedByID,listviewID,[order],fieldID) Select @createdByID,@lastModifiedByID,@listviewID,@order" & myTotalCountingEach & ",ID From vwField " _
                & "Where ID In (@fieldID" & myTotalCountingEach & ") And ID Not In (Select fieldID From vwListViewFieldAssignment Where listviewID=@listviewID);"
                ' Example: two fields give @fieldID1 with @order1 and @fieldID2 with @order2, so
                ' each statement pairs one field with its own position.
                myParams.Add("@fieldID" & myTotalCountingEach, i.FieldID) : myParams.Add("@order" & myTotalCountingEach, i.Order)
            Next

            Try
                _connection.Open()
                Dim myCmd As New SqlCommand(mySql, _connection)
                myCmd.CommandTimeout = _sqlCommandTimeout
                myCmd.Parameters.Clear()
                If Not myParams Is Nothing Then
                    For Each myKey As String In myParams.Keys
                        myCmd.Parameters.AddWithValue(myKey, myParams(myKey))
                    Next
                End If
                myCmd.Parameters.AddWithValue("@createdByID", _currentuserID)
                myCmd.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
                myCmd.Parameters.AddWithValue("@listviewID", listviewID)
                myCmd.ExecuteNonQuery()
                _connection.Close()
                myReturn = True
            Catch ex As Exception
                myMessage = ex.ToString
                If _connection.State = ConnectionState.Open Then _connection.Close()
                myReturn = False
            End Try
        End If
        Return New Libraries.ReturnItem(myReturn, myMessage)
    End Function
    ''' <summary>
    ''' Clears every field assignment of the view. A following InsertFields call then writes the
    ''' whole list with its new orders, instead of skipping fields that were already assigned.
    ''' </summary>
    Public Function DeleteAllFelds(ByVal listviewID As Integer) As Libraries.ReturnItem
        Dim myReturn As Boolean = True
        Dim myMessage As String = ""
        Dim mySql As String = "Delete From [ListViewFieldAssignment] Where listviewID=@listviewID;"
        Try
            _connection.Open()
            Dim myCmd As New SqlCommand(mySql, _connection)
            myCmd.CommandTimeout = _sqlCommandTimeout
            myCmd.Parameters.AddWithValue("@listviewID", listviewID)
            myCmd.ExecuteNonQuery()
            _connection.Close()
            myReturn = True
        Catch ex As Exception
            myMessage = ex.ToString
            If _connection.State = ConnectionState.Open Then _connection.Close()
            myReturn = False
        End Try
        Return New Libraries.ReturnItem(myReturn, myMessage)
    End Function
    ''' <summary>
    ''' Two Updates in one batch make the given view the default and clear IsDefault on every other
    ''' view with the same object and component, leaving at most one default for that pair. A
    ''' componentID of 0 matches views whose ComponentID is null. If listviewID does not belong to
    ''' that object and component, the first Update changes nothing while the second still clears
    ''' all the others, leaving no default at all. The returned item always reports success and
    ''' carries listviewID.
    ''' </summary>
    Public Function SetDefaultListView(ByVal listviewID As Integer, ByVal objectID As Integer, ByVal componentID As Integer) As ReturnItem
        Dim myCmd As SqlCommand
        Dim mySql As String = "Update [ListView] Set [IsDefault]=1 Where [ObjectID]=@ObjectID And IsNull([ComponentID],0)=@ComponentID And [ID]=@ListViewID;" _
        & "Update [ListView] Set [IsDefault]=0 Where [ObjectID]=@ObjectID And IsNull([ComponentID],0)=@ComponentID And [ID]<>@ListViewID;"

        _connection.Open()
        Try
        myCmd = New SqlCommand(mySql, _connection)
        myCmd.CommandTimeout = _sqlCommandTimeout
        myCmd.Parameters.Clear()
        myCmd.Parameters.AddWithValue("@ownerID", _currentuserID)
        myCmd.Parameters.AddWithValue("@createdByID", _currentuserID)
        myCmd.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
        myCmd.Parameters.AddWithValue("@ListViewID", listviewID)
        myCmd.Parameters.AddWithValue("@ObjectID", objectID)
        myCmd.Parameters.AddWithValue("@ComponentID", componentID)
        myCmd.CommandText = myCmd.CommandText
        myCmd.ExecuteNonQuery()
        Finally
        _connection.Close()
        End Try

        Return New ReturnItem(True, "", listviewID)
    End Function
    ''' <summary>
    ''' A current user ID of 0 or below gets False without any lookup. A user holding the
    ''' ManageListView permission may use every view. Anyone else may use a view only if it exists
    ''' and the user owns it, or it is public, or it is linked in vwListViewAccess to one of the
    ''' user's groups.
    ''' </summary>
    Public Function HasListViewAccess(ByVal listviewID As Integer) As Boolean
        Dim myReturn As Boolean = False
        If _currentuserID > 0 Then
            Dim currentUser = New Bals.User(_currentuserID, _connectionString, _currentuserID)
            If currentUser.HasPermission(Enums.Permissions.ManageListView) Then
                myReturn = True
            Else
                Dim myListGroupIDs As New List(Of String)
                Dim myUsersBal As New Bals.Users(_connectionString, _currentuserID)
                Dim myAssociatedGroups As DataTable = myUsersBal.GetAssociatedGroups(_currentuserID)
                For Each dr As DataRow In myAssociatedGroups.Rows
                    ' Rows with a null GroupID are skipped, and the IDs are kept as strings to be
                    ' sent as parameter values.
                    If Not IsDBNull(dr("GroupID")) Then myListGroupIDs.Add(dr("GroupID").ToString)
                Next
                ' The In (...) list must not be empty, because SQL Server rejects an empty list,
                ' so 0 is added as a placeholder. It matches an access link only if some group
                ' really has ID 0.
                If myListGroupIDs.Count = 0 Then myListGroupIDs.Add("0")

                Dim listviews As DataTable

                Dim wheres As New List(Of String)
                Dim whereparams As New Hashtable
                Dim myGroupParamNames As New List(Of String)
                ' Each group gets a named parameter, @groupID0, @groupID1 and so on, so the In
                ' list contains only parameter names. Example: groups 3 and 8 give In
                ' (@groupID0,@groupID1) with the values "3" and "8".
                For n As Integer = 0 To myListGroupIDs.Count - 1
                    myGroupParamNames.Add("@groupID" & n) : whereparams.Add("@groupID" & n, myListGroupIDs(n))
                Next
                wheres.Add("ID=@listviewID") : whereparams.Add("@listviewID", listviewID)
                ' The owner is compared with the ID of the User object loaded for the current
                ' user. The three access routes are joined by OR inside parentheses, so the And
                ' with the ID condition applies to all of them.
                wheres.Add("(ownerID=@ownerID OR isPublic=1 OR ID In (Select listviewID From vwListViewAccess Where GroupID In (" & String.Join(",", myGroupParamNames.ToArray) & ")))") : whereparams.Add("@ownerID", currentUser.ID)

                listviews = GetListViews("*", String.Join(" And ", wheres.ToArray), whereparams)

                ' True only if the filtered query returns a row, so a listviewID that does not
                ' exist also gives False.
                myReturn = (listviews.Rows.Count > 0)
            End If
        End If
        Return myReturn
    End Function
#End Region

#Region "Helper Classes"
    ''' <summary>
    ''' Carries one group link for InsertAccesses, which reads only GroupID from it.
    ''' </summary>
    Public Class AccessibleTo
        Public Sub New()

        End Sub
        Public Sub New(ByVal ID As Integer, ByVal groupID As Integer)
            _ID = ID
            _groupID = groupID
        End Sub
        Private _ID As Integer = 0
        Public Property ID() As Integer
            Get
                Return _ID
            End Get
            Set(ByVal value As Integer)
                _ID = value
            End Set
        End Property

        Private _groupID As Integer = 0
        Public Property GroupID() As Integer
            Get
                Return _groupID
            End Get
            Set(ByVal value As Integer)
                _groupID = value
            End Set
        End Property

        Private _group__Name As String = ""
        Public Property Group__Name() As String
            Get
                Return _group__Name
            End Get
            Set(ByVal value As String)
                _group__Name = value
            End Set
        End Property
    End Class
    ''' <summary>
    ''' Carries one field assignment for InsertFields, which reads FieldID and Order. The
    ''' two-argument constructor leaves Order at 0, so set Order before inserting if the position
    ''' matters.
    ''' </summary>
    Public Class FieldAssignment
        Public Sub New()

        End Sub
        Public Sub New(ByVal ID As Integer, ByVal fieldID As Integer)
            _ID = ID
            _fieldID = fieldID
        End Sub
        Private _ID As Integer = 0
        Public Property ID() As Integer
            Get
                Return _ID
            End Get
            Set(ByVal value As Integer)
                _ID = value
            End Set
        End Property

        Private _fieldID As Integer = 0
        Public Property FieldID() As Integer
            Get
                Return _fieldID
            End Get
            Set(ByVal value As Integer)
                _fieldID = value
            End Set
        End Property

        Private _field__Name As String = ""
        Public Property Field__Name() As String
            Get
                Return _field__Name
            End Get
            Set(ByVal value As String)
                _field__Name = value
            End Set
        End Property

        Private _field__Label As String = ""
        Public Property Field__Label() As String
            Get
                Return _field__Label
            End Get
            Set(ByVal value As String)
                _field__Label = value
            End Set
        End Property

        Private _order As Integer = 0
        ''' <summary>
        ''' Position of the field within the view; InsertFields stores it in the [order] column.
        ''' </summary>
        Public Property Order() As Integer
            Get
                Return _order
            End Get
            Set(ByVal value As Integer)
                _order = value
            End Set
        End Property
    End Class
#End Region

End Class
