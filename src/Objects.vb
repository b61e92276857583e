Imports System.Data.SqlClient
Imports System.Web
Imports Core.Enums
Imports System.Web.HttpServerUtility

Partial Public Class Objects
    Inherits Libraries.BaseBal
    Private _connection As SqlConnection = New SqlConnection()
    Private _connectionString As String = ""
    Private _currentuserID As Integer = 0
    ''' <summary>
    ''' Applied as SqlCommand.CommandTimeout, which is counted in seconds, so the default of
    ''' 1200 gives a query 20 minutes before it is cancelled.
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
    Private _currentuserAssociatedGroupIDStringList As List(Of String)
    Private _exceptions As List(Of Exception)
    ''' <summary>
    ''' The connection is created here but not opened.
    ''' </summary>
    Public Sub New(ByVal connectionString As String, ByVal currentuserID As Integer)
        _connection = New SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID
        _exceptions = New List(Of Exception)
    End Sub

End Class
