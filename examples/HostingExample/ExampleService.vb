Imports System.Threading
Imports ELBEFEN.Dravimex.Hosting.Service.AppHost
Imports ELBEFEN.Dravimex.Logging

' The example's service: while it runs it writes a line to its log every ten seconds.
Public Class ExampleService
    Implements IAppService

    ''' <summary>
    ''' A System.Threading.Timer. It is Nothing until Run, and Shutdown disposes it. Holding it in a
    ''' field keeps it from being collected while the service runs.
    ''' </summary>
    Private _timer As Timer

    Public Sub Run(ByVal args() As String, ByVal hostInfoTypeName As String) Implements IAppService.Run
        ExampleLog.Instance.Write(LogEntryTypes.Informational, "Example service started.")
        ' The first Tick comes after ten seconds and then every ten seconds after that, on a
        ' thread-pool thread rather than the caller's.
        _timer = New Timer(AddressOf Tick, Nothing, TimeSpan.FromSeconds(10), TimeSpan.FromSeconds(10))
    End Sub

    Private Sub Tick(ByVal state As Object)
        ExampleLog.Instance.Write(LogEntryTypes.Informational, "Example service is running.")
    End Sub

    Public Sub Shutdown() Implements IAppService.Shutdown
        ' The guard covers Shutdown being called when Run never created the timer.
        If _timer IsNot Nothing Then _timer.Dispose()
        ExampleLog.Instance.Write(LogEntryTypes.Informational, "Example service stopped.")
        ' Called after the last Write, so the wait covers the stopped line as well.
        ExampleLog.Instance.WaitForLogFlush()
    End Sub

    ''' <summary>
    ''' There is no initialization thread, so this returns at once.
    ''' </summary>
    Public Sub WaitForInitializationThreadEnd() Implements IAppService.WaitForInitializationThreadEnd
    End Sub

    Public Function WaitForInitializationThreadEnd(ByVal timeToWait As TimeSpan) As Boolean Implements IAppService.WaitForInitializationThreadEnd
        ' True whatever timeToWait is, for the same reason as above.
        Return True
    End Function

    ''' <summary>
    ''' These events are declared only to satisfy IAppService, and none of them is raised in this
    ''' class.
    ''' </summary>
    Public Event MainInitiating As EventHandler Implements IAppService.MainInitiating
    Public Event ApplicationRestartRequest As EventHandler Implements IAppService.ApplicationRestartRequest
    Public Event InitializationThreadExit As EventHandler Implements IAppService.InitializationThreadExit
    Public Event InitializationThreadExiting As EventHandler Implements IAppService.InitializationThreadExiting
    Public Event InitializationThreadException As ThreadExceptionEventHandler Implements IAppService.InitializationThreadException
    Public Event ShutdownInitiated As EventHandler Implements IAppService.ShutdownInitiated

End Class

' The example's log, "Example Log": .\Logs\ExampleLog.logx unless the .config says otherwise.
Public Class ExampleLog
    Inherits Log

    ''' <summary>
    ''' The Private constructor makes this the only instance, created on first use of ExampleLog.
    ''' </summary>
    Public Shared ReadOnly Instance As New ExampleLog()

    Private Sub New()
        MyBase.New("Example Log")
    End Sub
End Class
