Imports Core.Bals
Namespace Global.Core.Libraries
''' <summary>
''' Each key is a fixed string returned on every call, so all code that stores and reads session
''' values through these properties agrees on the key. Changing a returned string leaves values
''' stored under the old key unreachable until they are written again.
''' </summary>
Public Class SessionNames
    Public Shared ReadOnly Property SessionUser() As String
        Get
            Return "_sessionUser"
        End Get
    End Property
    ''' <summary>
    ''' Each property returns a distinct string. Two properties sharing a string would make their
    ''' session values overwrite each other.
    ''' </summary>
    Public Shared ReadOnly Property SessionUserConfigVersion() As String
        Get
            Return "_sessionUserConfigVersion"
        End Get
    End Property
    Public Shared ReadOnly Property SessionId() As String
        Get
            Return "_sessionId"
        End Get
    End Property
    Public Shared ReadOnly Property SessionCallCenter() As String
        Get
            Return "_sessionCenter"
        End Get
    End Property
    Public Shared ReadOnly Property SessionAlertMessage() As String
        Get
            Return "_sessionAlertMessage"
        End Get
    End Property
    Public Shared ReadOnly Property SessionErrorMessage() As String
        Get
            Return "_sessionErrorMessage"
        End Get
    End Property
    ''' <summary>
    ''' The redirect alert and error messages have keys of their own, separate from
    ''' SessionAlertMessage and SessionErrorMessage, so values kept under one never overwrite the
    ''' other.
    ''' </summary>
    Public Shared ReadOnly Property SessionRedirAlertMessage() As String
        Get
            Return "_sessionRedirAlertMessage"
        End Get
    End Property
    Public Shared ReadOnly Property SessionRedirErrorMessage() As String
        Get
            Return "_sessionRedirErrorMessage"
        End Get
    End Property
    Public Shared ReadOnly Property SessionCurrentEventLogName() As String
        Get
            Return "_sessionCurrentEventLog"
        End Get
    End Property
    Public Shared ReadOnly Property SessionCurrentEventLogObjectId() As String
        Get
            Return "_sessionCurrentEventLogObjectId"
        End Get
    End Property
    Public Shared ReadOnly Property SessionCurrrentAlertsName() As String
        Get
            Return "_sessionCurrentAlerts"
        End Get
    End Property
    Public Shared ReadOnly Property SessionCultureProperty() As String
        Get
            Return "_sessionCultureProperty"
        End Get
    End Property
    Public Shared ReadOnly Property SessionLanguageLocale() As String
        Get
            Return "_sessionLanguageLocale"
        End Get
    End Property
    Public Shared ReadOnly Property SessionUserRecordUsage() As String
        Get
            Return "_sessionUserrecordusage"
        End Get
    End Property

End Class

End Namespace
