Imports Core.Bals
Namespace Global.Core.Libraries
    ''' <summary>
    ''' Empty base class that both Validation and Validations inherit.
    ''' </summary>
    Public MustInherit Class BaseBal

    End Class
End Namespace
