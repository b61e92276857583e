Imports Core.Bals
Namespace Global.Core.Libraries
    ''' <summary>
    ''' Holds a message text, its kind (alert or error) and an async flag; each of the three fields
    ''' can be set through a constructor or its property.
    ''' </summary>
    Public Class AlertItem
        ''' <summary>
        ''' Leaves Message as Nothing, Type as Alert (the enum's 0 value) and IsAsync as False.
        ''' </summary>
        Public Sub New()
        End Sub
        Public Sub New(ByVal message As String, ByVal type As messageTypes)
            _message = message
            _type = type
        End Sub
        ''' <summary>
        ''' Same as the two-argument form, but also sets IsAsync, which otherwise stays False.
        ''' </summary>
        Public Sub New(ByVal message As String, ByVal type As messageTypes, ByVal isAsync As Boolean)
            _message = message
            _type = type
            _isAsync = isAsync
        End Sub
        Public Enum messageTypes
            Alert = 0
            Err = 1
        End Enum
        Private _message As String
        Private _type As messageTypes
        Private _isAsync As Boolean
        Public Property Message() As String
            Get
                Return _message
            End Get
            Set(ByVal Value As String)
                _message = Value
            End Set
        End Property
        Public Property Type() As messageTypes
            Get
                Return _type
            End Get
            Set(ByVal Value As messageTypes)
                _type = Value
            End Set
        End Property
        Public Property IsAsync() As Boolean
            Get
                Return _isAsync
            End Get
            Set(ByVal value As Boolean)
                _isAsync = value
            End Set
        End Property
    End Class
End Namespace
