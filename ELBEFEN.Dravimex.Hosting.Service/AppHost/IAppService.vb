' Contract for a hosted application. Run starts it with arguments and a host info type name, and
' events report startup, restart requests, shutdown, and the initialization thread's progress or
' failure. Callers can wait for that thread, optionally with a time limit.
Imports System.Threading

Namespace AppHost
Public Interface IAppService
    Sub Run(ByVal args As String(), ByVal hostInfoTypeName As String)
    Event MainInitiating As EventHandler
    Event ApplicationRestartRequest As EventHandler
    Event InitializationThreadExit As EventHandler
    Event InitializationThreadExiting As EventHandler
    Event InitializationThreadException As ThreadExceptionEventHandler
    Event ShutdownInitiated As EventHandler

    Sub Shutdown()
    Sub WaitForInitializationThreadEnd()
    Function WaitForInitializationThreadEnd(ByVal timeToWait As TimeSpan) As Boolean
End Interface
End Namespace
