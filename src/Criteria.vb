Imports Core.Libraries
Imports System.Data.SqlClient

Public Class Criteria : Inherits BaseBal
#Region "Properties"
    Private _connection As New SqlConnection()
    ''' <summary>
    ''' Passed to Criterias in OnLoad, so loading uses the same database and user as this
    ''' object.
    ''' </summary>
    Private _connectionString As String = ""
    Private _currentuserID As Integer = 0

    ''' <summary>
    ''' 0 means "not loaded". OnLoad resets it to 0 when no row exists, so callers should check
    ''' ID after using the loading constructor.
    ''' </summary>
    Private _ID As Integer = 0
    Private _guID As String = ""
    Private _name As String = ""
    Private _description As String = ""
    Private _ownerID As Integer = 0
    Private _createdByID As Integer = 0
    Private _lastModifiedByID As Integer = 0
    ''' <summary>
    ''' Defaults to the UTC time of construction. This is kept when no row is loaded or the
    ''' row's date is DBNull.
    ''' </summary>
    Private _createdDate As Date = Date.UtcNow
    Private _lastModifiedDate As Date = Date.UtcNow
    ''' <summary>
    ''' Stays False unless the loaded row holds a non-null value.
    ''' </summary>
    Private _isActive As Boolean = False
    Private _isDeleted As Boolean = False
    Private _objectID As Integer = 0
    Private _condition As String = ""

    ''' <summary>
    ''' These values are read from the row columns object__Name, object__Label and
    ''' object__PluralLabel. They are set only by OnLoad, so assigning ObjectID does not refresh
    ''' them.
    ''' </summary>
    Private _object__Name As String = ""
    Private _object__Label As String = ""
    Private _object__PluralLabel As String = ""

    ''' <summary>
    ''' The owner, creator and last-modifier names are likewise filled only by OnLoad, from
    ''' columns of the same names.
    ''' </summary>
    Private _owner__Name As String = ""
    Private _createdBy__Name As String = ""
    Private _lastModifiedBy__Name As String = ""

    ''' <summary>
    ''' Read-only. It can be set only through the three-argument constructor, and it may be
    ''' reset to 0 by OnLoad.
    ''' </summary>
    Public ReadOnly Property ID As Integer
        Get
            Return _ID
        End Get
    End Property
    Public ReadOnly Property GuID As String
        Get
            Return _guID
        End Get
    End Property
    Public Property Name As String
        Get
            Return _name
        End Get
        Set(ByVal value As String)
            _name = value
        End Set
    End Property
    Public Property Description As String
        Get
            Return _description
        End Get
        Set(ByVal value As String)
            _description = value
        End Set
    End Property
    Public Property OwnerID As Integer
        Get
            Return _ownerID
        End Get
        Set(ByVal value As Integer)
            _ownerID = value
        End Set
    End Property
    ''' <summary>
    ''' The audit IDs and dates have no setters. Their values come only from OnLoad.
    ''' </summary>
    Public ReadOnly Property CreatedByID As Integer
        Get
            Return _createdByID
        End Get
    End Property
    Public ReadOnly Property LastModifiedByID As Integer
        Get
            Return _lastModifiedByID
        End Get
    End Property
    Public ReadOnly Property CreatedDate As Date
        Get
            Return _createdDate
        End Get
    End Property
    Public ReadOnly Property LastModifiedDate As Date
        Get
            Return _lastModifiedDate
        End Get
    End Property
    Public Property IsActive As Boolean
        Get
            Return _isActive
        End Get
        Set(ByVal value As Boolean)
            _isActive = value
        End Set
    End Property
    Public ReadOnly Property IsDeleted As Boolean
        Get
            Return _isDeleted
        End Get
    End Property
    ''' <summary>
    ''' Changing this leaves Object__Name, Object__Label and Object__PluralLabel describing the
    ''' previously loaded object.
    ''' </summary>
    Public Property ObjectID As Integer
        Get
            Return _objectID
        End Get
        Set(ByVal value As Integer)
            _objectID = value
        End Set
    End Property
    Public Property Condition As String
        Get
            Return _condition
        End Get
        Set(ByVal value As String)
            _condition = value
        End Set
    End Property

    Public ReadOnly Property Object__Name As String
        Get
            Return _object__Name
        End Get
    End Property
    Public ReadOnly Property Object__Label As String
        Get
            Return _object__Label
        End Get
    End Property
    Public ReadOnly Property Object__PluralLabel As String
        Get
            Return _object__PluralLabel
        End Get
    End Property

    Public ReadOnly Property Owner__Name As String
        Get
            Return _owner__Name
        End Get
    End Property
    Public ReadOnly Property CreatedBy__Name As String
        Get
            Return _createdBy__Name
        End Get
    End Property
    Public ReadOnly Property LastModifiedBy__Name As String
        Get
            Return _lastModifiedBy__Name
        End Get
    End Property
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Builds an unloaded instance. ID is 0, and all other fields keep their defaults.
    ''' </summary>
    Sub New(ByVal connectionString As String, ByVal currentuserID As Integer)
        Me._connection = New SqlConnection(connectionString)
        Me._connectionString = connectionString
        Me._currentuserID = currentuserID
    End Sub

    ''' <summary>
    ''' Queries the database during construction through OnLoad. Any database error therefore
    ''' surfaces from New.
    ''' </summary>
    Sub New(ByVal ID As Integer, ByVal connectionString As String, ByVal currentuserID As Integer)
        Me._connection = New SqlConnection(connectionString)
        Me._connectionString = connectionString
        Me._currentuserID = currentuserID
        Me._ID = ID
        Me.OnLoad()
    End Sub
#End Region

#Region "OnLoad"
    Private Sub OnLoad()
        ' GetCriteria returns Nothing when no row matches. Otherwise the row must contain
        ' every column read below, or the indexer throws.
        Dim row As DataRow = (New Bals.Criterias(Me._connectionString, Me._currentuserID)).GetCriteria(Me._ID)
        If (Not row Is Nothing) Then
            ' DBNull.ToString gives an empty string, so null text columns become "" and Trim
            ' never fails on them.
            Me._guID = Trim(row("guID").ToString())
            Me._name = Trim(row("name").ToString())
            Me._description = Trim(row("description").ToString())
            ' IsNumeric rejects DBNull, so a null ownerID leaves OwnerID at 0. A value of 12
            ' sets it to 12.
            If (IsNumeric(row("ownerID"))) Then Me._ownerID = row("ownerID")
            If (IsNumeric(row("createdByID"))) Then Me._createdByID = row("createdByID")
            If (IsNumeric(row("lastModifiedByID"))) Then Me._lastModifiedByID = row("lastModifiedByID")
            ' Dates and booleans are checked with IsDBNull instead, because IsNumeric would
            ' reject valid values of those types.
            If (Not IsDBNull(row("createdDate"))) Then Me._createdDate = row("createdDate")
            If (Not IsDBNull(row("lastModifiedDate"))) Then Me._lastModifiedDate = row("lastModifiedDate")
            If (Not IsDBNull(row("isActive"))) Then Me._isActive = row("isActive")
            If (Not IsDBNull(row("isDeleted"))) Then Me._isDeleted = row("isDeleted")
            If (IsNumeric(row("objectID"))) Then Me._objectID = row("objectID")
            Me._condition = Trim(row("condition").ToString())

            Me._object__Name = Trim(row("object__Name").ToString())
            Me._object__Label = Trim(row("object__Label").ToString())
            Me._object__PluralLabel = Trim(row("object__PluralLabel").ToString())

            Me._owner__Name = Trim(row("owner__Name").ToString())
            Me._createdBy__Name = Trim(row("createdBy__Name").ToString())
            Me._lastModifiedBy__Name = Trim(row("lastModifiedBy__Name").ToString())
        Else
            ' When no row exists, ID becomes 0 and every other field keeps its default. For
            ' example, New Criteria(99, ...) with no row 99 gives ID 0 and Name "".
            Me._ID = 0
        End If
    End Sub
#End Region
End Class
