Imports Core.Bals
Namespace Global.Core.Libraries

    ''' <summary>
    ''' Holds one display field's name, label, format and check value. The constructors set these
    ''' once, and the properties only read them afterward.
    ''' </summary>
    Public Class FieldHelper

        ''' <summary>
        ''' Members are numbered from 1, so the default value 0 is not a named member. The
        ''' constructors always supply a member, using None when no format is given.
        ''' </summary>
        Enum FormatTypes
            None = 1
            Currency = 2
            Percent = 3
            ShortDate = 4
            DateTime = 5
            Decimal2 = 6
            ShortTime = 7
            UTCDateTime = 8
            [String] = None
            Number = Decimal2
            Time = ShortTime
            Fulldate = UTCDateTime
        End Enum

        Private _fieldName As String
        Private _fieldLabel As String
        Private _fieldFormat As FormatTypes
        Private _fieldCheck As Object

        Public ReadOnly Property FieldName() As String
            Get
                Return _fieldName
            End Get
        End Property

        Public ReadOnly Property FieldLabel() As String
            Get
                Return _fieldLabel
            End Get
        End Property

        Public ReadOnly Property FieldFormat() As FormatTypes
            Get
                Return _fieldFormat
            End Get
        End Property

        Public ReadOnly Property FieldCheck() As Object
            Get
                Return _fieldCheck
            End Get
        End Property

        ''' <summary>
        ''' The two shorter constructors chain to the four-argument one, which fills in
        ''' FormatTypes.None and a Nothing check value.
        ''' </summary>
        Public Sub New(ByVal fieldName As String, ByVal fieldLabel As String)
            Me.New(fieldName, fieldLabel, FormatTypes.None, Nothing)
        End Sub

        Public Sub New(ByVal fieldName As String, ByVal fieldLabel As String, ByVal fieldFormat As FormatTypes)
            Me.New(fieldName, fieldLabel, fieldFormat, Nothing)
        End Sub

        Public Sub New(ByVal fieldName As String, ByVal fieldLabel As String, ByVal fieldFormat As FormatTypes, ByVal fieldCheck As Object)
            _fieldName = fieldName
            _fieldLabel = fieldLabel
            _fieldFormat = fieldFormat
            _fieldCheck = fieldCheck
        End Sub

    End Class

    Public Class FieldHelperCollection

        ''' <summary>
        ''' Keeps the FieldHelper objects in the order they were added. Because ArrayList is
        ''' untyped, items come back as Object.
        ''' </summary>
        Private _fields As ArrayList

        Public ReadOnly Property Count As Integer
            Get
                Return _fields.Count
            End Get
        End Property

        Public Sub New()
            Me._fields = New ArrayList
        End Sub

        Public Sub Add(ByVal fieldHelper As FieldHelper)
            Me._fields.Add(fieldHelper)
        End Sub

        ''' <summary>
        ''' Adds each element in array order through the single-item Add. A Nothing array throws at
        ''' the For Each.
        ''' </summary>
        Public Sub Add(ByVal fieldHelpers As FieldHelper())
            For Each fh As FieldHelper In fieldHelpers
                Me.Add(fh)
            Next
        End Sub
        ''' <summary>
        ''' The index is 1-based: itemnum 1 returns the first field added and itemnum Count returns
        ''' the last. A value of 0 or anything above Count falls outside the ArrayList and throws.
        ''' </summary>
        Public Function GetFilterHelper(ByVal itemnum As Integer) As FieldHelper
            Return Me._fields(itemnum - 1)
        End Function

    End Class

End Namespace
