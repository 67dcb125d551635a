' Stand-in for the host program's clsPushLogger (SiMon_Classes.dll): writes each entry to the
' console, to "<loggingSystem>.log" in the application's folder, and to the push action.
Imports System.IO

Public Class clsPushLogger
    Private ReadOnly _LoggingSystem As String
    Private ReadOnly _PushAction As Action(Of String)
    Private ReadOnly _CanPushFunc As Func(Of Boolean)
    Private ReadOnly _LogConsole As Boolean
    Private ReadOnly _LogFile As Boolean

    Public Sub New(loggingSystem As String, pushAction As Action(Of String), canPushFunc As Func(Of Boolean), logConsole As Boolean, logFile As Boolean)
        _LoggingSystem = loggingSystem
        _PushAction = pushAction
        _CanPushFunc = canPushFunc
        _LogConsole = logConsole
        _LogFile = logFile
    End Sub

    Public Sub LogError(ex As Exception, pushToClients As Boolean)
        Write("ERROR " & ex.Message, pushToClients)
    End Sub

    Public Sub LogInfo(info As String, pushToClients As Boolean)
        Write("INFO " & info, pushToClients)
    End Sub

    Private Sub Write(text As String, pushToClients As Boolean)
        Dim line As String = String.Format("{0:yyyy-MM-dd HH:mm:ss} {1}: {2}", Date.Now, _LoggingSystem, text)
        If _LogConsole Then Console.WriteLine(line)
        If _LogFile Then File.AppendAllText(Path.Combine(AppContext.BaseDirectory, _LoggingSystem & ".log"), line & Environment.NewLine)
        If pushToClients AndAlso _PushAction IsNot Nothing AndAlso (_CanPushFunc Is Nothing OrElse _CanPushFunc()) Then _PushAction(line)
    End Sub
End Class
