Imports System.Data.SqlClient
Imports Core.Libraries

''' <summary>
''' Read access to permission grants. Lists and single rows by ID come from Objects under the name
''' "PermissionGrant", and GetIdByGuID queries vwPermissionGrant directly on this class's own
''' connection.
''' </summary>
Public Class PermissionGrants
    Inherits BaseBal

#Region "Properties"
    ''' <summary>
    ''' Only GetIdByGuID opens this connection, and it closes it right after filling the table.
    ''' </summary>
    Private _connection As New SqlConnection
    Private _connectionString As String = ""
    Private _currentuserID As Integer = 0
    ''' <summary>
    ''' Seconds applied as CommandTimeout to the commands this class builds itself; it is not passed
    ''' to Objects.
    ''' </summary>
    Private _sqlCommandTimeout As Integer = 1200
    Private _administratorID As Integer = 1
    Private _guestuserID As Integer = 1

    Public Property SQLCommandTimeout As Integer
        Get
            Return _sqlCommandTimeout
        End Get
        Set(value As Integer)
            _sqlCommandTimeout = value
        End Set
    End Property

    Public Property AdministratorID As Integer
        Get
            Return _administratorID
        End Get
        Set(value As Integer)
            _administratorID = value
        End Set
    End Property

    Public Property GuestuserID As Integer
        Get
            Return _guestuserID
        End Get
        Set(value As Integer)
            _guestuserID = value
        End Set
    End Property
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Stores the connection details only; no query runs here.
    ''' </summary>
    Public Sub New(connectionString As String, currentuserID As Integer)
        MyBase.New()
        _connection = New SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID
    End Sub
#End Region

#Region "Methods"
    ''' <summary>
    ''' Will return a DataTable of permissiongrants.
    ''' </summary>
    ''' <param name="selectString">The string for the select sql statement, default is *.</param>
    ''' <param name="whereString">The string for the filtering of the view, default is empty.</param>
    ''' <param name="whereParams">A hashtable of the where parameters as key (string - the parameter) value (object - the value) pairs.</param>
    ''' <param name="orderbystring">The string for the sorting of the view, default is empty.</param>
    ''' <param name="startRowNumber">Set start row to limit records returned, default is 0.</param>
    ''' <param name="endRowNumber">Set end row to limit records returned, default is 0.</param>
    ''' <returns>Datatable - table of records from the sql view vwPermissionGrant.</returns>
    Public Function GetPermissionGrants(Optional selectString As String = "*", _
                                Optional whereString As String = "", _
                                Optional whereParams As Hashtable = Nothing, _
                                Optional orderbystring As String = "", _
                                Optional startRowNumber As Integer = 0, _
                                Optional endRowNumber As Integer = 0 _
                                ) As DataTable
        Dim objectsBal As New Objects(_connectionString, _currentuserID)
        ' Delegates to Objects.GetObjectRecords under the name "PermissionGrant". The where text
        ' and hashtable keys must agree, for example "ID=@ID" with "@ID".
        Return objectsBal.GetObjectRecords("PermissionGrant", selectString, whereString, whereParams, orderbystring, startRowNumber, endRowNumber, "", "")
    End Function

    ''' <summary>
    ''' Returns permissiongrant data for given parameters as a row in a datatable. If no records exist then null is returned.
    ''' </summary>
    ''' <param name="ID">Id.</param>
    ''' <returns>DataRow - row in a datatable.</returns>
    Public Function GetPermissionGrant(ID As Integer) As DataRow
        ' A single condition joined with " And " gives just "ID=@ID", and the ID travels as a
        ' parameter.
        Dim listwhere As New List(Of String)
        listwhere.Add("ID=@ID")
        Dim whereparams As New Hashtable
        whereparams.Add("@ID", ID)
        Dim dt As DataTable = GetPermissionGrants("*", Join(listwhere.ToArray, " And "), whereparams)
        'Check for a record
        If dt.Rows.Count > 0 Then
            ' With no order given, the first row returned is used if more than one matched.
            Return dt.Rows(0)
        Else
            Return Nothing
        End If
    End Function
#End Region

#Region "Other Methods"

    ''' <summary>
    ''' Returns id for given guid, zero otherwise.
    ''' </summary>
    ''' <param name="guID">Guid.</param>
    ''' <returns>Integer - Id.</returns>
    Public Function GetIdByGuID(guID As String) As Integer
        ' Nothing, blank or whitespace-only GUIDs skip the query and return 0.
        If Len(Trim(guID)) > 0 Then
            Dim sql As String = "Select id as myid From vwPermissionGrant Where guID=@guID;"
            Dim dt As New DataTable()
            _connection.Open()
            Try
            Dim cm As New SqlClient.SqlCommand(sql, _connection)
            cm.CommandTimeout = _sqlCommandTimeout
            cm.Parameters.Clear()
            cm.Parameters.AddWithValue("@guID", guID)
            Dim da As New SqlClient.SqlDataAdapter
            da.SelectCommand = cm
            da.Fill(dt)
            ' The connection is closed right after Fill, before the result is checked.
            Finally
            _connection.Close()
            End Try

            'Check for a record
            If dt.Rows.Count > 0 Then
                ' The myid alias from the query is read here; if several rows match, the first is
                ' used.
                Return CInt(dt.Rows(0).Item("myid"))
            End If
        End If
        ' Zero is the not-found value, so it also covers a blank GUID.
        Return 0
    End Function

#End Region

End Class
