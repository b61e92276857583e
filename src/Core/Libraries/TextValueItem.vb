Imports Core.Bals
Namespace Global.Core.Libraries

''' <summary>
''' Both fields start as empty strings rather than Nothing, so an instance made with the
''' parameterless constructor can be read without null checks.
''' </summary>
Public Class TextValueItem
    Private _text As String = ""
    Private _value As String = ""
    Public Property Text() As String
        Get
            Return _text
        End Get
        Set(ByVal value As String)
            _text = value
        End Set
    End Property

    Public Property Value() As String
        Get
            Return _value
        End Get
        Set(ByVal value As String)
            _value = value
        End Set
    End Property

    Public Sub New()

    End Sub
    ''' <summary>
    ''' The arguments are stored as given, so passing Nothing replaces the empty-string default.
    ''' </summary>
    Public Sub New(ByVal text As String, ByVal value As String)
        _text = text
        _value = value
    End Sub

End Class
End Namespace
