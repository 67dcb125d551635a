' Sends this component's log messages through one module-level push logger tagged "Compile_DLL".
' Until InitialiseLogger runs, that logger is built with Nothing for both push delegates.
' InitialiseLogger replaces it, and LogError and LogInfo forward to whichever instance is current.
Imports SiMon_Classes

Friend Module modLogWrapperCompileDLL
    Private Const _LoggingSystem As String = "Compile_DLL"

    Private _LogWrapper As New clsPushLogger(_LoggingSystem, Nothing, Nothing, True, True)

    Public Sub InitialiseLogger(pushAction As Action(Of String), canPushFunc As Func(Of Boolean), Optional logConsole As Boolean = True, Optional logFile As Boolean = True)
        _LogWrapper = New clsPushLogger(_LoggingSystem, pushAction, canPushFunc, logConsole, logFile)
    End Sub

    Public Sub LogError(ex As Exception, Optional pushToClients As Boolean = True)
        _LogWrapper.LogError(ex, pushToClients)
    End Sub

    Public Sub LogInfo(info As String, Optional pushToClients As Boolean = True)
        _LogWrapper.LogInfo(info, pushToClients)
    End Sub

End Module
