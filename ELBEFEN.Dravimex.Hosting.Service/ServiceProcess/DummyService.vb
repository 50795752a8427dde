' Wraps an application host created from a description, routes its log events into the host
' service log and blocks the starting thread until the process ends; Stop must therefore come from
' another thread.
Imports ELBEFEN.Dravimex.Hosting.Service.AppHost

Namespace ServiceProcess
Friend Class DummyService
    Private _appHost As ApplicationHost

    Public Sub New(ByVal appDescr As RadixApplicationDescription)
        _appHost = appDescr.CreateApplicationHost
        AddHandler _appHost.LogEvent, AddressOf _appHost_LogEvent
    End Sub

    Private Sub _appHost_LogEvent(ByVal message As String, ByVal type1 As System.Diagnostics.EventLogEntryType)
        ' Error and FailureAudit are logged as errors and Warning as a warning; Information,
        ' SuccessAudit and any other value fall back to info.
        Select Case type1
            Case EventLogEntryType.Error, EventLogEntryType.FailureAudit
                HostServiceLog.Instance.Write(ELBEFEN.Dravimex.Logging.LogEntryTypes.Log_Error, message)
            Case EventLogEntryType.Warning
                HostServiceLog.Instance.Write(ELBEFEN.Dravimex.Logging.LogEntryTypes.Log_Warning, message)
            Case Else
                HostServiceLog.Instance.Write(ELBEFEN.Dravimex.Logging.LogEntryTypes.Log_Info, message)
        End Select
    End Sub

    Public Sub Start()
        _appHost.Start()
        ' A thread joining itself never returns, so Start blocks the calling thread indefinitely
        ' after the host starts.
        Call System.Threading.Thread.CurrentThread.Join()
    End Sub


    Public Sub [Stop]()
        _appHost.Stop()
    End Sub


End Class
End Namespace
