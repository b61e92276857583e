Imports System.Data.SqlClient
Imports Core.Enums
Imports Core.Libraries

Public Class DetailViews
    Inherits BaseBal

    ''' <summary>
    ''' One connection is shared by every method of this instance. Each method opens it and closes
    ''' it again, so calls on one instance must not overlap, because opening an SqlConnection that
    ''' is already open throws. The constructor replaces this initial empty connection.
    ''' </summary>
    Private _connection As New SqlConnection
    Private _connectionString As String = ""
    Private _currentuserID As Integer = 0
    ''' <summary>
    ''' Every command built here gets this as its CommandTimeout, which is measured in seconds, so
    ''' 1200 allows twenty minutes per statement.
    ''' </summary>
    Private _sqlCommandTimeout As Integer = 1200

    ''' <summary>
    ''' Both IDs default to 1, and callers can replace them through the properties below.
    ''' </summary>
    Private _administratorID As Integer = 1
    Private _guestuserID As Integer = 1

    Public Property SQLCommandTimeout() As Integer
        Get
            Return Me._sqlCommandTimeout
        End Get
        Set(value As Integer)
            Me._sqlCommandTimeout = value
        End Set
    End Property
    Public Property AdministratorID() As Integer
        Get
            Return Me._administratorID
        End Get
        Set(value As Integer)
            Me._administratorID = value
        End Set
    End Property
    Public Property GuestuserID() As Integer
        Get
            Return Me._guestuserID
        End Get
        Set(value As Integer)
            Me._guestuserID = value
        End Set
    End Property

    ''' <summary>
    ''' The connection string is kept as well as the connection so that the helper Objects and
    ''' DetailView instances created below can open their own connections. currentuserID is stamped
    ''' into the owner, creator and modifier columns on writes.
    ''' </summary>
    Public Sub New(ByVal connectionString As String, ByVal currentuserID As Integer)
        Me._connection = New SqlConnection(connectionString)
        Me._connectionString = connectionString
        Me._currentuserID = currentuserID
    End Sub

    Public Function GetDetailViews(Optional ByVal selectString As String = "*", Optional ByVal whereString As String = "", Optional ByVal whereParams As Hashtable = Nothing, Optional ByVal orderbystring As String = "", Optional ByVal startRowNumber As Integer = 0, Optional ByVal endRowNumber As Integer = 0) As DataTable

        Dim _object As New Objects(Me._connectionString, Me._currentuserID)
        Dim _list As DataTable = _object.GetObjectRecords("DetailView", selectString, whereString, whereParams, orderbystring, startRowNumber, endRowNumber, "", "")

        Return _list
    End Function
    Public Function GetDetailView(ByVal ID As Integer) As DataRow

        Dim _list As DataTable
        Dim _objectqueries As List(Of String) = New List(Of String)
        Dim _objectqueryParams As Hashtable


        _objectqueries.Add("ID=@ID")
        _objectqueryParams = New Hashtable
        _objectqueryParams.Add("@ID", ID)
        _list = Me.GetDetailViews("*", String.Join(" And ", _objectqueries.ToArray), _objectqueryParams)
        If _list.Rows.Count > 0 Then
            Return _list.Rows(0)
        Else
            Return Nothing
        End If

    End Function
    ''' <summary>
    ''' Returns only active views, with isActive bound to 1, sorted by the name column.
    ''' </summary>
    Public Function GetSelectorDetailViews() As DataTable

        Dim _list As DataTable
        Dim _objectqueries As List(Of String) = New List(Of String)
        Dim _objectqueryParams As Hashtable


        _objectqueries.Add("isActive=@isActive")
        _objectqueryParams = New Hashtable
        _objectqueryParams.Add("@isActive", 1)

        _list = Me.GetDetailViews("*", String.Join(" And ", _objectqueries.ToArray), _objectqueryParams, "name")

        Return _list
    End Function

    ''' <summary>
    ''' Returns the id of the view with this guID text, or 0 when guID is blank or all whitespace,
    ''' or when no row matches. The blank check avoids a database round trip altogether.
    ''' </summary>
    Public Function GetIdByGuID(ByVal guID As String) As Integer

        If Len(Trim(guID)) > 0 Then

            Dim _query As String = "Select id as myid From vwDetailView Where guID=@guID;"
            Me._connection.Open()

            Dim _sqlCommand As New SqlCommand(_query, Me._connection)
            _sqlCommand.CommandTimeout = Me._sqlCommandTimeout
            _sqlCommand.Parameters.Clear()
            _sqlCommand.Parameters.AddWithValue("@guID", guID)

            Dim _table As New DataTable
            Dim sqlAdapter As New SqlDataAdapter()
            sqlAdapter.SelectCommand = _sqlCommand
            Try
                sqlAdapter.Fill(_table)
            Finally
                Me._connection.Close()
            End Try

            If _table.Rows.Count > 0 Then
                ' The myid value is converted implicitly to Integer on return.
                Return _table.Rows(0)("myid")
            End If

        End If

        Return 0
    End Function
    ''' <summary>
    ''' Returns the id of one active view for the object, or 0 when objectID is not positive or
    ''' nothing matches. Top 1 without an Order By leaves it to the database to choose among several
    ''' active views.
    ''' </summary>
    Public Function GetIdByObjectRecord(ByVal objectID As Integer, ByVal recordID As Integer) As Integer

        If objectID > 0 Then

            Dim _query As String = "Select Top 1 id as myid From vwDetailView Where objectID=@objectID And isActive=1;"
            Dim _table As New DataTable
            Me._connection.Open()
            Try

            Dim _sqlCommand As New SqlCommand(_query, Me._connection)
            _sqlCommand.CommandTimeout = Me._sqlCommandTimeout
            _sqlCommand.Parameters.Clear()
            _sqlCommand.Parameters.AddWithValue("@objectID", objectID)

            Dim sqlAdapter As New SqlDataAdapter()
            sqlAdapter.SelectCommand = _sqlCommand
            sqlAdapter.Fill(_table)
            Finally
            Me._connection.Close()
            End Try

            If _table.Rows.Count > 0 Then
                Return _table.Rows(0)("myid")
            End If

        End If

        Return 0
    End Function
    ''' <summary>
    ''' Wraps the id of the component's view for the named object in a DetailView. When either
    ''' argument is missing or no row matches, it returns a DetailView built without an id rather
    ''' than Nothing, so callers always receive an object.
    ''' </summary>
    Public Function GetComponentListViewByObjectName(ByVal componentID As Integer, ByVal objectName As String) As DetailView

        If componentID > 0 And Len(Trim(objectName)) > 0 Then

            Dim _query As String = "Select id as myid From vwDetailView Where componentID=@componentID And object__Name=@objectName;"
            Dim _table As New DataTable
            Me._connection.Open()
            Try

            Dim _sqlCommand As New SqlCommand(_query, Me._connection)
            _sqlCommand.CommandTimeout = Me._sqlCommandTimeout
            _sqlCommand.Parameters.Clear()
            _sqlCommand.Parameters.AddWithValue("@componentID", componentID)
            _sqlCommand.Parameters.AddWithValue("@objectName", objectName)

            Dim sqlAdapter As New SqlDataAdapter()
            sqlAdapter.SelectCommand = _sqlCommand
            sqlAdapter.Fill(_table)
            Finally
            Me._connection.Close()
            End Try

            If _table.Rows.Count > 0 Then
                Return New DetailView(_table.Rows(0)("myid"), Me._connectionString, Me._currentuserID)
            End If

        End If

        Return New DetailView(Me._connectionString, Me._currentuserID)
    End Function

    Public Function GetDuplicateDetailViews(ByVal id As Integer, ByVal objectID As String, ByVal name As String) As DataTable

        Dim _query As String = "Select * From vwDetailView Where id<>@id And objectID=@objectID And name=@name;"
        Dim _table As New DataTable
        Me._connection.Open()
        Try

        Dim _sqlCommand As New SqlCommand(_query, Me._connection)
        _sqlCommand.CommandTimeout = Me._sqlCommandTimeout
        _sqlCommand.Parameters.Clear()
        _sqlCommand.Parameters.AddWithValue("@id", id)
        _sqlCommand.Parameters.AddWithValue("@objectID", objectID)
        _sqlCommand.Parameters.AddWithValue("@name", name)

        Dim sqlAdapter As New SqlDataAdapter()
        sqlAdapter.SelectCommand = _sqlCommand
        sqlAdapter.Fill(_table)
        Finally
        Me._connection.Close()
        End Try

        Return _table
    End Function
    Public Function GetDetailViewSections(ByVal detailViewID As Integer) As DataTable

        Dim _query As String = "Select xyz.* From vwDetailViewSection xyz Where xyz.detailViewID=@detailViewID And xyz.isActive In (@isActive) " & _
                                "Order By [order];"
        Dim _table As New DataTable
        Me._connection.Open()
        Try

        Dim _sqlCommand As New SqlCommand(_query, Me._connection)
        _sqlCommand.CommandTimeout = Me._sqlCommandTimeout
        _sqlCommand.Parameters.Clear()
        _sqlCommand.Parameters.AddWithValue("@detailViewID", detailViewID)
        _sqlCommand.Parameters.AddWithValue("@isActive", Statuses.Active)

        Dim sqlAdapter As New SqlDataAdapter()
        sqlAdapter.SelectCommand = _sqlCommand
        sqlAdapter.Fill(_table)
        Finally
        Me._connection.Close()
        End Try

        Return _table
    End Function

    ''' <summary>
    ''' Inserts a view and then records an audit trail for the new record. Owner, creator and last
    ''' modifier are all set to the current user, regardless of any owner set on the DetailView
    ''' passed in.
    ''' </summary>
    Public Function InsertDetailView(ByVal detailview As DetailView) As ReturnItem
        Dim _objects As New Objects(Me._connectionString, Me._currentuserID)
        ' The object id for "DetailView" is needed after the insert, to read the new record's
        ' field values back for the audit trail.
        Dim _objectID As Integer = _objects.GetIdByName("DetailView")

        Dim _lastInsertedID As Integer
        Dim _query As String = "Insert Into [DetailView] " & _
                                "(name,[description],ownerID,createdByID,lastModifiedByID,objectID,componentID,label,isdefault,issystem) Values " & _
                                "(@name,@description,@ownerID,@createdByID,@lastModifiedByID,@objectID,@componentID,@label,@isdefault,@issystem);"

        Me._connection.Open()
        Dim _sqlCommand As New SqlCommand(_query, Me._connection)
        _sqlCommand.CommandTimeout = Me._sqlCommandTimeout
        _sqlCommand.Parameters.Clear()
        _sqlCommand.Parameters.AddWithValue("@name", detailview.Name)
        _sqlCommand.Parameters.AddWithValue("@description", detailview.Description)
        _sqlCommand.Parameters.AddWithValue("@ownerID", Me._currentuserID)
        _sqlCommand.Parameters.AddWithValue("@createdByID", Me._currentuserID)
        _sqlCommand.Parameters.AddWithValue("@lastModifiedByID", Me._currentuserID)
        ' An object or component id of zero or less is stored as NULL rather than 0.
        If detailview.ObjectID > 0 Then
            _sqlCommand.Parameters.AddWithValue("@objectID", detailview.ObjectID)
        Else
            _sqlCommand.Parameters.AddWithValue("@objectID", DBNull.Value)
        End If
        If detailview.ComponentID > 0 Then
            _sqlCommand.Parameters.AddWithValue("@componentID", detailview.ComponentID)
        Else
            _sqlCommand.Parameters.AddWithValue("@componentID", DBNull.Value)
        End If
        _sqlCommand.Parameters.AddWithValue("@label", detailview.Label)
        ' The flags are sent as 1 or 0.
        _sqlCommand.Parameters.AddWithValue("@isdefault", IIf(detailview.IsDefault, 1, 0))
        _sqlCommand.Parameters.AddWithValue("@issystem", IIf(detailview.IsSystem, 1, 0))
        ' Appending SCOPE_IDENTITY to the same batch returns the identity this insert created in
        ' the same round trip. ExecuteScalar yields it and it is converted to Integer: for
        ' example, if the row gets identity 42, _lastInsertedID becomes 42.
        _sqlCommand.CommandText += "Select SCOPE_IDENTITY();"
        Try
            _lastInsertedID = _sqlCommand.ExecuteScalar()
        Finally
            ' The connection is closed before the audit calls, which run through the separate Objects
            ' instance.
            Me._connection.Close()
        End Try

        'insert audit trail
        Dim _objectrecordfieldvalues As List(Of Objects.RecordFieldValue) = _objects.GetRecordFieldValue(_objectID, _lastInsertedID)
        ' The new record's field values go to history with Nothing as the prior data, since the
        ' record had no earlier state.
        Dim _returnitem As ReturnItem = _objects.InsertObjectRecordFieldHistories(_objectrecordfieldvalues, Nothing)

        ' Success is judged only by a positive new id, and the message is empty either way.
        Return New ReturnItem(_lastInsertedID > 0, "", _lastInsertedID)
    End Function
    ''' <summary>
    ''' Updates every editable column of a view and writes history that compares its data before and
    ''' after the change.
    ''' </summary>
    Public Function UpdateDetailView(ByVal detailview As DetailView) As ReturnItem
        Dim _objects As New Objects(Me._connectionString, Me._currentuserID)
        Dim _objectID As Integer = _objects.GetIdByName("DetailView")

        'write the audit trail
        Dim _objectrecorddatas As List(Of Objects.RecordObjectData) = _objects.GetRecordObjectData(_objectID, detailview.ID)

        ' The prior-state snapshot taken just above must be read before this statement runs; read
        ' afterwards, it would already hold the new values.
        Dim _query As String = "Update [DetailView] Set " & _
                            "name=@name,[description]=@description,ownerID=Coalesce(@ownerID,ownerID),lastModifiedByID=@lastModifiedByID,lastModifiedDate=@lastModifiedDate,objectID=@objectID,componentID=@componentID,label=@label,isdefault=@isdefault,issystem=@issystem,isActive=@isActive Where ID=@ID;"
        Me._connection.Open()
        Dim _sqlCommand As New SqlCommand(_query, Me._connection)
        _sqlCommand.CommandTimeout = Me._sqlCommandTimeout
        _sqlCommand.Parameters.Clear()
        _sqlCommand.Parameters.AddWithValue("@ID", detailview.ID)
        _sqlCommand.Parameters.AddWithValue("@name", detailview.Name)
        _sqlCommand.Parameters.AddWithValue("@description", detailview.Description)
        If detailview.OwnerID > 0 Then
            _sqlCommand.Parameters.AddWithValue("@ownerID", detailview.OwnerID)
        Else
            _sqlCommand.Parameters.AddWithValue("@ownerID", DBNull.Value)
        End If
        _sqlCommand.Parameters.AddWithValue("@lastModifiedByID", Me._currentuserID)
        ' lastModifiedDate comes from the application clock in UTC, not from the database.
        _sqlCommand.Parameters.AddWithValue("@lastModifiedDate", Date.UtcNow)
        If detailview.ObjectID > 0 Then
            _sqlCommand.Parameters.AddWithValue("@objectID", detailview.ObjectID)
        Else
            _sqlCommand.Parameters.AddWithValue("@objectID", DBNull.Value)
        End If
        If detailview.ComponentID > 0 Then
            _sqlCommand.Parameters.AddWithValue("@componentID", detailview.ComponentID)
        Else
            _sqlCommand.Parameters.AddWithValue("@componentID", DBNull.Value)
        End If
        _sqlCommand.Parameters.AddWithValue("@label", detailview.Label)
        _sqlCommand.Parameters.AddWithValue("@isdefault", IIf(detailview.IsDefault, 1, 0))
        _sqlCommand.Parameters.AddWithValue("@issystem", IIf(detailview.IsSystem, 1, 0))
        ' IsActive is written as well, so an update can deactivate or reactivate a view.
        _sqlCommand.Parameters.AddWithValue("@isActive", IIf(detailview.IsActive, 1, 0))
        Try
            _sqlCommand.ExecuteNonQuery()
        Finally
            Me._connection.Close()
        End Try

        'insert audit trail
        Dim _objectrecordfieldvalues As List(Of Objects.RecordFieldValue) = _objects.GetRecordFieldValue(_objectID, detailview.ID)
        ' The pre-update snapshot is passed together with the freshly read field values, so the
        ' history can pair old values with new ones.
        Dim _returnitem As ReturnItem = _objects.InsertObjectRecordFieldHistories(_objectrecordfieldvalues, _objectrecorddatas)

        ' Success depends only on the view having a positive ID, not on how many rows the update
        ' changed.
        Return New ReturnItem(detailview.ID > 0, "", detailview.ID)
    End Function
    ''' <summary>
    ''' Deletes a single view by passing it to the list version as a one-item list.
    ''' </summary>
    Public Function DeleteDetailView(ByVal ID As Integer) As ReturnItem
        Return Me.DeleteDetailViews(New List(Of Integer) From {ID})
    End Function
    ''' <summary>
    ''' Deletes all listed views in one statement. An empty list skips the database and reports
    ''' success. Any exception is caught and returned as a failure carrying the full exception text.
    ''' No audit entry is written here.
    ''' </summary>
    Public Function DeleteDetailViews(ByVal IDs As List(Of Integer)) As ReturnItem

        Dim bolReturn As Boolean = True
        Dim strExceptionMessage As String = ""

        If IDs.Count > 0 Then
            Dim _IDs As New List(Of String)
            For Each _ID As Integer In IDs
                _IDs.Add(_ID)
            Next

            ' The integer ids are joined as text into the IN list: for example, {3, 7} gives
            ' "Delete From [DetailView] Where ID In (3,7);".
            Dim _query As String = "Delete From [DetailView] Where ID In (" & String.Join(",", _IDs.ToArray) & ");"
            Try
                Me._connection.Open()
                Dim _sqlCommand As New SqlCommand(_query, Me._connection)
                _sqlCommand.CommandTimeout = Me._sqlCommandTimeout
                _sqlCommand.ExecuteNonQuery()
                Me._connection.Close()
                bolReturn = True
            Catch ex As Exception
                strExceptionMessage = ex.ToString
                ' The connection is closed only if the failure left it open, so the next call on
                ' this instance can open it again.
                If Me._connection.State = ConnectionState.Open Then Me._connection.Close()
                bolReturn = False
            End Try
        End If

        Return New ReturnItem(bolReturn, strExceptionMessage)
    End Function

    ''' <summary>
    ''' Writes all placements for one view as a single batch of Insert statements. Each placement
    ''' gets its own numbered parameters, while the creator, modifier and view id are shared by all
    ''' of them. A Nothing list returns success without touching the database. Exceptions are caught
    ''' and returned as failure with their text.
    ''' </summary>
    Public Function InsertFieldAssignments(ByVal detailviewID As Integer, ByVal fieldassignments As List(Of FieldAssignment)) As ReturnItem

        Dim bolReturn As Boolean = True
        Dim strExceptionMessage As String = ""

        Dim _parametervalues As New Hashtable

        If Not fieldassignments Is Nothing AndAlso fieldassignments.Count > 0 Then

            Dim intCounter As Integer = 0
            Dim strFieldAssignmentQuery As String = ""
            For Each _fieldassign As FieldAssignment In fieldassignments
                ' The counter starts at 1 and keeps each parameter name unique within the batch.
                ' The second placement, for example, uses @detailViewSectionID2, @fieldID2,
                ' @order2, @isRequired2 and @isEditable2.
                intCounter = intCounter + 1
                strFieldAssignmentQuery += "Insert Into [DetailViewFieldAssignment] " & _
                                            "(createdByID,lastModifiedByID,detailViewID,detailViewSectionID,fieldID,[order],isRequired,isEditable) " & _
                                            "Select " & _
                                            "@createdByID,@lastModifiedByID,@detailViewID,@detailViewSectionID" & intCounter & _
                                            ",@fieldID" & intCounter & _
                                            ",@order" & intCounter & _
                                            ",@isRequired" & intCounter & _
                                            ",@isEditable" & intCounter & _
                                            ";"
                ' A section or field id of zero or less is stored as NULL.
                If _fieldassign.DetailViewSectionID > 0 Then
                    _parametervalues.Add("@detailViewSectionID" & intCounter, _fieldassign.DetailViewSectionID)
                Else
                    _parametervalues.Add("@detailViewSectionID" & intCounter, DBNull.Value)
                End If
                If _fieldassign.FieldID > 0 Then
                    _parametervalues.Add("@fieldID" & intCounter, _fieldassign.FieldID)
                Else
                    _parametervalues.Add("@fieldID" & intCounter, DBNull.Value)
                End If
                _parametervalues.Add("@order" & intCounter, _fieldassign.Order)
                _parametervalues.Add("@isRequired" & intCounter, _fieldassign.IsRequired)
                _parametervalues.Add("@isEditable" & intCounter, _fieldassign.IsEditable)
            Next

            Try
                Me._connection.Open()
                Dim _sqlCommand As New SqlCommand(strFieldAssignmentQuery, Me._connection)
                _sqlCommand.CommandTimeout = Me._sqlCommandTimeout
                _sqlCommand.Parameters.Clear()
                If Not _parametervalues Is Nothing Then
                    ' Hashtable key order is unspecified, which does not matter because parameters
                    ' are matched by name.
                    For Each item As String In _parametervalues.Keys
                        _sqlCommand.Parameters.AddWithValue(item, _parametervalues.Item(item))
                    Next
                End If
                ' These three shared parameters are added once, after the loop, and every Insert
                ' in the batch refers to them.
                _sqlCommand.Parameters.AddWithValue("@createdByID", Me._currentuserID)
                _sqlCommand.Parameters.AddWithValue("@lastModifiedByID", Me._currentuserID)
                _sqlCommand.Parameters.AddWithValue("@detailViewID", detailviewID)
                ' All the Inserts run as one command, so an error in any of them is reported as a
                ' failure of the whole call.
                _sqlCommand.ExecuteNonQuery()
                Me._connection.Close()

                bolReturn = True
            Catch ex As Exception
                strExceptionMessage = ex.ToString
                If Me._connection.State = ConnectionState.Open Then Me._connection.Close()
                bolReturn = False
            End Try

        End If

        Return New ReturnItem(bolReturn, strExceptionMessage)
    End Function
    ''' <summary>
    ''' Removes every field placement of a view in one statement, so calling it before
    ''' InsertFieldAssignments replaces a view's layout wholesale. Errors are caught and returned as
    ''' failure with the exception text.
    ''' </summary>
    Public Function DeleteAllFieldAssignments(ByVal detailviewID As Integer) As ReturnItem

        Dim bolReturn As Boolean = True
        Dim strExceptionMessage As String = ""
        Dim _query As String = "Delete From [DetailViewFieldAssignment] Where detailviewID=@detailviewID;"

        Try
            Me._connection.Open()
            Dim _sqlCommand As New SqlCommand(_query, Me._connection)
            _sqlCommand.CommandTimeout = Me._sqlCommandTimeout
            _sqlCommand.Parameters.AddWithValue("@detailviewID", detailviewID)
            _sqlCommand.ExecuteNonQuery()
            Me._connection.Close()

            bolReturn = True
        Catch ex As Exception
            strExceptionMessage = ex.ToString
            If Me._connection.State = ConnectionState.Open Then Me._connection.Close()
            bolReturn = False
        End Try

        Return New ReturnItem(bolReturn, strExceptionMessage)
    End Function

    ''' <summary>
    ''' Holds one field placement; InsertFieldAssignments reads every property except ID. Numbers
    ''' default to 0 and flags default to False.
    ''' </summary>
    Public Class FieldAssignment
        Private _ID As Integer = 0
        Private _detailViewSectionID As Integer = 0
        Private _fieldID As Integer = 0
        Private _order As Integer = 0
        Private _isRequired As Boolean = False
        Private _isEditable As Boolean = False

        Public Property ID() As Integer
            Get
                Return Me._ID
            End Get
            Set(value As Integer)
                Me._ID = value
            End Set
        End Property
        Public Property DetailViewSectionID() As Integer
            Get
                Return Me._detailViewSectionID
            End Get
            Set(value As Integer)
                Me._detailViewSectionID = value
            End Set
        End Property
        Public Property FieldID() As Integer
            Get
                Return Me._fieldID
            End Get
            Set(value As Integer)
                Me._fieldID = value
            End Set
        End Property
        Public Property Order() As Integer
            Get
                Return Me._order
            End Get
            Set(value As Integer)
                Me._order = value
            End Set
        End Property
        Public Property IsRequired() As Boolean
            Get
                Return Me._isRequired
            End Get
            Set(value As Boolean)
                Me._isRequired = value
            End Set
        End Property
        Public Property IsEditable() As Boolean
            Get
                Return Me._isEditable
            End Get
            Set(value As Boolean)
                Me._isEditable = value
            End Set
        End Property

        Public Sub New()
        End Sub
        ''' <summary>
        ''' Sets every value at once, in the same order as the properties.
        ''' </summary>
        Public Sub New(ByVal ID As Integer, ByVal detailViewSectionID As Integer, ByVal fieldID As Integer, ByVal order As Integer, ByVal isRequired As Boolean, ByVal isEditable As Boolean)
            Me._ID = ID
            Me._detailViewSectionID = detailViewSectionID
            Me._fieldID = fieldID
            Me._order = order
            Me._isRequired = isRequired
            Me._isEditable = isEditable
        End Sub
    End Class

End Class
