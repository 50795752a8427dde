' Hosts an application in a separate AppDomain and keeps it running. Start makes one synchronous
' attempt and, if that fails, hands off to a thread-pool loop that retries until Stop is called.
' Each attempt creates the domain, stores this host in the domain's data, runs the entry assembly
' there and then drives it through an AppHostMessenger. _hostedAppLock guards the
' _hostedDomain/_messenger pair; shutdown snapshots both under the lock and releases them outside
' it. The hosted side calls back through the Friend On* methods to report initialization-thread
' exits, exceptions and restart requests, which can trigger shutdown, restart and support mail.
Imports System.Runtime.Remoting
Imports ELBEFEN.Dravimex.Logging

Namespace AppHost
Public Class ApplicationHost
    Inherits MarshalByRefObject

    ''' <summary>
    ''' Key of the AppDomain data slot that holds the host, shared by GetApplicationHost and
    ''' SetApplicationHost.
    ''' </summary>
    Private Const ApplicationHostInstance_AppDomainDataName As String = "_ApplicationHost"

    'The _appDescr argument is the appdescr from the current AppDomain. The _appDescr private variable represents the appDescr of the host AppDomain.
    Public Sub New(ByVal appDescr As RadixApplicationDescription)
        _appDescr = appDescr
    End Sub

    Public ReadOnly Property ServiceName() As String
        Get
            Return _appDescr.ServiceDisplayName
        End Get
    End Property

    Private ReadOnly Property AutoRestart() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Because the class is a MarshalByRefObject, code inside the hosted domain gets a proxy back
    ''' to this host rather than a copy; TryCast yields Nothing when the slot is empty.
    ''' </summary>
    Friend Shared Function GetApplicationHost(ByVal domain As AppDomain) As ApplicationHost
        Return TryCast(domain.GetData(ApplicationHostInstance_AppDomainDataName), ApplicationHost)
    End Function

    Friend Shared Sub SetApplicationHost(ByVal domain As AppDomain, ByVal hostCallback As ApplicationHost)
        domain.SetData(ApplicationHostInstance_AppDomainDataName, hostCallback)
    End Sub

    Public Event LogEvent As EventLogEntryHandler

    Private _hostedAppLock As New Object
    Private _appDescr As RadixApplicationDescription
    Private _dbSyncMode As Boolean
    Private _messenger As AppHostMessenger
    Private _hostedDomain As AppDomain
    Private _mainThreadException As TSBool
    Private _starting As TSBool
    Private _stopCalled As TSBool

    ''' <summary>
    ''' Only allowed before any start attempt and while no domain exists, because the mode changes
    ''' the hosted arguments, mail behaviour and failure handling of Start.
    ''' </summary>
    Public Overridable Sub EnableDBSyncMode()
        If _starting OrElse _hostedDomain IsNot Nothing Then
            Throw New InvalidOperationException
        End If
        _dbSyncMode = True
    End Sub

    Public Sub Start()
        Start(Nothing)
    End Sub

    ''' <summary>
    ''' Makes one attempt on the caller's thread; a failure there is not thrown (except in DB sync
    ''' mode) but starts a background retry loop.
    ''' </summary>
    Public Sub Start(ByVal additionalArgs() As String)
        If Not Start(additionalArgs, False) Then
            StartBackground(additionalArgs)
        End If
    End Sub

    Private Sub StartBackground(ByVal additionalArgs() As String)
        System.Threading.ThreadPool.QueueUserWorkItem(AddressOf StartBackground, additionalArgs)
    End Sub

    Private Sub StartBackground(ByVal state As Object)
        Start(CType(state, String()), True)
    End Sub

    ''' <summary>
    ''' Returns True on success or when the loop ends because Stop was called, and False after one
    ''' failed attempt when continueUntilStopped is False; a ToggleValue result of False is treated
    ''' as another start already running.
    ''' </summary>
    Private Function Start(ByVal additionalArgs() As String, ByVal continueUntilStopped As Boolean) As Boolean
        If Not _starting.ToggleValue(True) Then
            Throw New InvalidOperationException("Start is already in progress.")
        End If
        Try
            ' Despite its name, firstFailure marks when this call began and is the base for the
            ' minute counts in both mails.
            Dim firstFailure As DateTime = DateTime.Now
            ' Date.MinValue here means no failure mail has been sent yet in this call, which also
            ' gates the recovery mail below.
            Dim lastMailDate As DateTime = Nothing
            Do Until _stopCalled
                Try
                    ' Cleared on every attempt so an exception reported by an earlier hosted
                    ' instance does not affect the exit handling of this one.
                    _mainThreadException.Value = False
                    Dim shutdownHost As Boolean
                    SyncLock _hostedAppLock
                        shutdownHost = _hostedDomain IsNot Nothing OrElse _
                            _messenger IsNot Nothing
                    End SyncLock
                    ' Tears down any leftover domain or messenger from a previous attempt before
                    ' creating a new one.
                    If shutdownHost Then
                        ShutdownHostedApp()
                    End If
                    SyncLock _hostedAppLock
                        _hostedDomain = _appDescr.CreateProcessingAppDomain
                        ApplicationHost.SetApplicationHost(_hostedDomain, Me)
                        ' The messenger is looked up only after ExecuteAssembly has returned, and
                        ' the entry assembly receives the argument list built without
                        ' additionalArgs; those go to the messenger instead.
                        _hostedDomain.ExecuteAssembly( _
                            System.Reflection.Assembly.GetEntryAssembly.Location, _
                            Nothing, GetHostedAppDomainArgs())
                        _messenger = AppHostMessenger.GetAppHostMessenger(_hostedDomain)
                    End SyncLock
                    _messenger.Start(additionalArgs)

                    ' A recovery notice is sent only if a failure mail was sent earlier in this
                    ' same call.
                    If Not _dbSyncMode AndAlso lastMailDate <> Date.MinValue Then

                        Dim sbOK As New Text.StringBuilder
                        sbOK.AppendLine(String.Format("After one or more failures, service {0} was started successfully. It has been {1:0} minutes since the first attempt to start.", _
                            ServiceName, DateTime.Now.Subtract(firstFailure).TotalMinutes))
                        sbOK.AppendLine()
                        SendSupportMail(ServiceName & " - Service started", sbOK.ToString, False)

                        OnLogEvent(sbOK.ToString, EventLogEntryType.Information)
                    End If
                    Return True
                Catch ex As Exception
                    If Not _dbSyncMode Then
                        ' Throttles failure mail to one per 15 minutes; for example, if an attempt
                        ' takes almost no time, with the 30-second pause mails go out at about
                        ' minute 0 and then at the first failure after minute 15, and failures in
                        ' between are neither mailed nor logged.
                        If lastMailDate = Date.MinValue OrElse _
                            (DateTime.Now.Subtract(lastMailDate)).TotalMinutes > 15 Then

                            Dim sbFail As New Text.StringBuilder
                            sbFail.AppendLine(String.Format("Service {0} is not starting due to the exception below. It has been {1:0} minutes since the first attempt to start.", _
                                ServiceName, DateTime.Now.Subtract(firstFailure).TotalMinutes))
                            sbFail.AppendLine()
                            sbFail.Append(ex.ToString)
                            SendSupportMail(ServiceName & " - Service not starting", sbFail.ToString, True)
                            lastMailDate = DateTime.Now

                            OnLogEvent(sbFail.ToString, EventLogEntryType.Error)
                        End If
                    End If
                    ShutdownHostedApp()
                    ' In DB sync mode there is no retry; the exception reaches the caller after
                    ' cleanup.
                    If _dbSyncMode Then
                        Throw
                    End If
                    If Not _stopCalled AndAlso continueUntilStopped Then
                        System.Threading.Thread.Sleep(TimeSpan.FromSeconds(PauseTimeAfterStartFailure))
                    End If
                End Try
                If Not continueUntilStopped Then
                    Return False
                End If
            Loop
            ShutdownHostedApp()
        Finally
            _starting.Value = False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Seconds to wait between retry attempts in the background loop.
    ''' </summary>
    Protected Overridable ReadOnly Property PauseTimeAfterStartFailure() As Integer
        Get
            Return 30
        End Get
    End Property

    Private Function GetHostedAppDomainArgs() As String()
        Return GetHostedAppDomainArgs(Nothing)
    End Function

    ''' <summary>
    ''' Appends any additional arguments to the description's argument list, then sets /dbsync in DB
    ''' sync mode or /run:inproc otherwise.
    ''' </summary>
    Private Function GetHostedAppDomainArgs(ByVal additionalArgs() As String) As String()
        Dim cmdLine As New CommandLineBuilder(_appDescr.BuildHostedAppDomainArgList)
        If additionalArgs IsNot Nothing AndAlso additionalArgs.Length > 0 Then
            cmdLine.AddRange(additionalArgs)
        End If
        If _dbSyncMode Then
            cmdLine.SetArgument("/dbsync")
        Else
            cmdLine.SetArgument("/run:inproc")
        End If
        Return cmdLine.ToArray
    End Function

    ''' <summary>
    ''' Takes a snapshot under the lock and shuts down outside it, so a slow shutdown does not block
    ''' other users of the lock.
    ''' </summary>
    Private Sub ShutdownHostedApp()
        Dim currentMessenger As AppHostMessenger = Nothing
        Dim currentDomain As AppDomain = Nothing
        SyncLock _hostedAppLock
            currentMessenger = _messenger
            currentDomain = _hostedDomain
        End SyncLock
        ShutdownHostedApp(currentMessenger, currentDomain)
    End Sub

    Private Sub ShutdownHostedApp(ByVal messenger As AppHostMessenger, ByVal hostedDomain As AppDomain)
        Try
            ' On a TimeoutException the messenger reference is kept so the field is still cleared
            ' below; any other exception sets it to Nothing, which leaves the field in place.
            If messenger IsNot Nothing Then
                Try
                    messenger.Shutdown()
                Catch ex As TimeoutException
                Catch
                    messenger = Nothing
                End Try
            End If
            ' The domain follows the same rule: AppDomainUnloadedException still clears the field,
            ' other failures leave it set.
            If hostedDomain IsNot Nothing Then
                Try
                    AppDomain.Unload(hostedDomain)
                Catch AdUnloadEx As AppDomainUnloadedException
                Catch
                    hostedDomain = Nothing
                End Try
            End If
        Finally
            SyncLock _hostedAppLock
                ' Fields are cleared only if they still refer to the same objects, so a messenger
                ' or domain installed meanwhile by another start attempt is kept.
                If messenger IsNot Nothing AndAlso _
                    messenger Is _messenger Then
                    _messenger = Nothing
                End If
                If hostedDomain IsNot Nothing AndAlso _
                    hostedDomain Is _hostedDomain Then
                    _hostedDomain = Nothing
                End If
            End SyncLock
        End Try
    End Sub

    Public Sub [Stop]()
        ' The flag is set before shutting down so a running retry loop exits instead of starting
        ' the app again.
        _stopCalled.Value = True
        ShutdownHostedApp()
    End Sub

    Public Sub WaitForInitializationThreadEnd()
        Dim currentMessenger As AppHostMessenger
        SyncLock _hostedAppLock
            currentMessenger = _messenger
        End SyncLock
        If currentMessenger IsNot Nothing Then
            currentMessenger.WaitForInitializationThreadEnd()
        End If
    End Sub

    Public Sub WaitForInitializationThreadEnd(ByVal timeToWait As System.TimeSpan)
        Dim currentMessenger As AppHostMessenger
        SyncLock _hostedAppLock
            currentMessenger = _messenger
        End SyncLock
        If currentMessenger IsNot Nothing Then
            currentMessenger.WaitForInitializationThreadEnd(timeToWait)
        End If
    End Sub

    Protected Friend Overridable Sub OnLogEvent(ByVal message As String, ByVal type As System.Diagnostics.EventLogEntryType)
        Try
            RaiseEvent LogEvent(message, type)
        Catch
            'If we're in an exception handler, we're between the frying pan and the fire. So if an exception occurs in that handler, swallow it.
        End Try
    End Sub

    Protected Friend Overridable Sub OnMainInitiating(ByVal e As EventArgs)
    End Sub

    Protected Friend Overridable Sub OnInitializationThreadExiting(ByVal e As EventArgs)
    End Sub

    ''' <summary>
    ''' Runs the exit handling on a new thread, so the caller does not wait for the shutdown and
    ''' possible restart it triggers.
    ''' </summary>
    Friend Sub InternalOnInitializationThreadExit(ByVal e As EventArgs)
        Dim t As New System.Threading.Thread(AddressOf OnInitializationThreadExitThreadTarget)
        t.Start()
    End Sub

    Private Sub OnInitializationThreadExitThreadTarget()
        Try
            OnInitializationThreadExit(EventArgs.Empty)

        Catch ex As Exception
            OnLogEvent("OnInitializationThreadExitThreadTarget: " & ex.ToString, EventLogEntryType.Error)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' The app is shut down on exit whenever an exit or exception setting asks for shutdown or
    ''' restart, and restarted only if a restart setting applies and Stop has not been called; in DB
    ''' sync mode it is always shut down.
    ''' </summary>
    Protected Overridable Sub OnInitializationThreadExit(ByVal e As EventArgs)
        If Not _dbSyncMode Then

            If _appDescr.ShutdownOnInitializationThreadExit OrElse _
                _appDescr.RestartOnInitializationThreadExit OrElse _
                (_mainThreadException AndAlso _
                (_appDescr.ShutdownOnInitializationThreadException OrElse _
                _appDescr.RestartOnInitializationThreadException)) Then

                ShutdownHostedApp()
            End If

            If Not _stopCalled AndAlso _
                (_appDescr.RestartOnInitializationThreadExit OrElse _
                (_mainThreadException AndAlso _
                _appDescr.RestartOnInitializationThreadException)) Then

                Try
                    Start()
                Catch ex As InvalidOperationException
                    ' A start attempt or retry loop already in progress brings the app up.
                    OnLogEvent("OnInitializationThreadExit: " & ex.Message, EventLogEntryType.Warning)
                End Try
            End If
        Else
            ShutdownHostedApp()
        End If
    End Sub

    Protected Friend Overridable Sub OnInitializationThreadException(ByVal e As System.Threading.ThreadExceptionEventArgs)
        ' Sets the flag read by OnInitializationThreadExit to choose the exception-specific
        ' shutdown and restart settings.
        _mainThreadException.Value = True
        If Not _dbSyncMode Then
            Try
                OnLogEvent(e.ToString, EventLogEntryType.Error)

                Dim sbBody As New Text.StringBuilder
                sbBody.Append(String.Format("Service {0} encountered an exception on its initialization thread.", ServiceName))
                sbBody.AppendLine()
                sbBody.AppendLine()
                sbBody.Append(e.Exception.ToString)
                SendSupportMail(ServiceName & " - Initialization thread exception", sbBody.ToString, True)

                OnLogEvent(sbBody.ToString, EventLogEntryType.Error)
            Catch
            End Try
        End If
    End Sub

    Protected Friend Overridable Sub OnApplicationRestartRequest(ByVal e As EventArgs)
        If Not _dbSyncMode Then
            Try
                OnLogEvent("Application restart requested.", EventLogEntryType.Information)
            Catch
            End Try
            ShutdownHostedApp()
            Start()
        End If
    End Sub

    Protected Friend Overridable Sub OnShutdownInitiated(ByVal e As EventArgs)
    End Sub

    Protected Sub SendSupportMail(ByVal subject As String, ByVal message As String, ByVal highPriority As Boolean)
        ServiceSupportMailTools.SendSupportMail(subject, message, highPriority)
    End Sub

    ''' <summary>
    ''' Returning Nothing gives this remoted object an infinite lease, so proxies held by the hosted
    ''' domain do not expire.
    ''' </summary>
    Public Overrides Function InitializeLifetimeService() As Object
        'I don't think we want automatic lease timeout
        Return Nothing
    End Function

    Public Delegate Sub EventLogEntryHandler(ByVal message As String, ByVal type As System.Diagnostics.EventLogEntryType)
End Class
End Namespace
