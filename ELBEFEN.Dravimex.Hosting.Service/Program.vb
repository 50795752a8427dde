#Region " Namespace Imports "

Imports ELBEFEN.Dravimex.Hosting.Service.Install
Imports ELBEFEN.Dravimex.Hosting.Service.Client
Imports System.Configuration

#End Region

''' <summary>
''' Entry point that picks one startup mode from the command line and runs it.
''' </summary>
Public Module Program

    ''' <summary>
    ''' The value of this setting is put into the client host URL exactly as stored.
    ''' </summary>
    Private Const PortConfigKeyName As String = "Application Server.Port"

    ''' <summary>
    ''' Main calls into this method to run the service.
    ''' </summary>
    Public Sub RunFromMain(ByVal appDescr As RadixApplicationDescription, ByVal args As String())
        ' Called before the run type is chosen, so it applies to every mode.
        ConfigUpdates.DisableGeneratePublisherEvidenceCheckBackground()
        Dim cmdLine As New CommandLineBuilder(args)
        ' "/dbsync" wins over any "/run:" value.
        Dim dbSync As Boolean = cmdLine.Contains("/dbsync")
        ' Text after "/run:", e.g. "/run:Service" gives "Service". Matching below ignores case. A
        ' missing or empty value opens the configuration window.
        Dim runType As String = cmdLine("/run:")

        Try
            If dbSync Then
                RunDBSync(appDescr, cmdLine.ToArray)
            ElseIf String.IsNullOrEmpty(runType) Then
                Program.RunConfiguration(appDescr)
            ElseIf runType.Equals("inproc_ui", StringComparison.OrdinalIgnoreCase) Then
                Throw New NotSupportedException
            ElseIf runType.Equals("debug", StringComparison.OrdinalIgnoreCase) Then
                RunDebug(appDescr)
            ElseIf runType.Equals("inproc", StringComparison.OrdinalIgnoreCase) Then
                RunInProcess(appDescr)
            ElseIf runType.Equals("service", StringComparison.OrdinalIgnoreCase) Then
                RunAsService(appDescr)
            ElseIf runType.Equals("restart", StringComparison.OrdinalIgnoreCase) Then
                RestartServiceWithAlert(appDescr)
            ElseIf runType.Equals("service_install", StringComparison.OrdinalIgnoreCase) Then
            ElseIf runType.Equals("service_install_auto", StringComparison.OrdinalIgnoreCase) Then
                Program.InstallService(appDescr)
            ElseIf runType.Equals("client_dev", StringComparison.OrdinalIgnoreCase) OrElse _
                runType.Equals("client_tcp", StringComparison.OrdinalIgnoreCase) Then
                RunAsClient(appDescr, runType.Equals("client_dev", StringComparison.OrdinalIgnoreCase))
            ElseIf runType.Equals("install", StringComparison.OrdinalIgnoreCase) Then
                RunInstall(appDescr, args)
            ElseIf runType.Equals("install_finalize", StringComparison.OrdinalIgnoreCase) Then
                RunInstallFinalize(appDescr, args)
            Else
                ' The description gets a chance to handle other run types first. The base returns
                ' False, so by default they are rejected.
                If Not appDescr.OnUnknownRunType(runType) Then
                    Throw New InvalidOperationException(String.Format("Invalid run type: {0}.", runType))
                End If
            End If
        Catch ex As Exception
            ' Logging is guarded so that a failure to log cannot replace the original exception.
            ' Throw rethrows it with its stack trace.
            Try
                HostServiceLog.Instance.Write(String.Format("Error in hosting assembly while running program in '{0}' mode.", runType), ex)
            Catch
            End Try
            Throw
        End Try
    End Sub

    Public Sub RunConfiguration(ByVal appDescr As RadixApplicationDescription)

        ' Set before the UI thread starts so configuration code sees the mode from the start.
        ELBEFEN.Dravimex.Config.ConfigManager.InConfigurationMode = True
        ' Creating a new thread for setup config
        Dim configUIThread As New System.Threading.Thread(AddressOf StartConfigUIThread)
        ' Apartment state can only be set before Start.
        configUIThread.SetApartmentState(Threading.ApartmentState.STA)
        ' starting new thread with Running radix as parameters
        configUIThread.Start(appDescr)
        ' waiting for thread join
        configUIThread.Join()

    End Sub

    ''' <summary>
    ''' Starts config application
    ''' </summary>
    ''' <remarks>
    ''' Running as new thread with apartmentState State.Sta (Single threaded apartment).  this is necessary for the CLICK ONCE updates to work
    ''' </remarks>
    Private Sub StartConfigUIThread(ByVal state As Object)
        ' The state is the description passed to Start below.
        Dim appDescr As RadixApplicationDescription = CType(state, RadixApplicationDescription)
        appDescr.StartConfigApplication()
    End Sub

    ''' <summary>
    ''' Runs the service assuming everything has been installed and configured.
    ''' </summary>
    Public Sub RunAsService(ByVal appDescr As RadixApplicationDescription)
        ' The service must be registered before it can run.
        If appDescr.ServiceInfo Is Nothing OrElse Not appDescr.ServiceInfo.Exists Then Throw New ApplicationException(String.Format("Service not found: {0}.", appDescr.ServiceDisplayName))
        ' Checked before the service object is created, so a hold file stops startup with nothing
        ' built.
        CheckForServiceHold()
        Dim serv As System.ServiceProcess.ServiceBase = appDescr.CreateService
        ' Blocks until the service stops.
        System.ServiceProcess.ServiceBase.Run(serv)

    End Sub


    Private Sub CheckForServiceHold()
        ' Only whether the file exists matters; its contents are never read.
        If System.IO.File.Exists(ELBEFEN.Dravimex.Hosting.Service.Install.InstallTools.GetServiceHoldFilePath) Then
            Throw New ApplicationException("A service hold file is preventing this process from starting as a service.")
        End If
    End Sub

    ''' <summary>
    ''' Installs the service using the radix application description provided.  Assumes the InstallUtil service already ran
    ''' the appropriate installers.
    ''' </summary>
    Public Sub InstallService(ByVal appDescr As RadixApplicationDescription)
        ' Get the service info
        Dim svc As ServiceInfo = appDescr.CreateNewServiceInfo
        ' Save the step to database to start the process
        svc.Save()
    End Sub

    ''' <summary>
    ''' Only registers the messenger for this domain; nothing is started here.
    ''' </summary>
    Private Sub RunInProcess(ByVal appDescr As RadixApplicationDescription)
        AppHost.AppHostMessenger.Initialize(appDescr)
    End Sub

    Public Sub RunDBSync(ByVal appDescr As RadixApplicationDescription, ByVal args As String())
        AppHost.AppHostMessenger.Initialize(appDescr, True)
    End Sub

    Private Sub RunDebug(ByVal appDescr As RadixApplicationDescription)
        ' start a service process thread w/o actual OS service controller support
        Dim svr As ELBEFEN.Dravimex.Hosting.Service.ServiceProcess.DummyService = New ELBEFEN.Dravimex.Hosting.Service.ServiceProcess.DummyService(appDescr)
        svr.Start()
    End Sub

    Public Sub RestartServiceWithAlert(ByVal appDescr As RadixApplicationDescription)
        If appDescr.ServiceInfo Is Nothing OrElse Not appDescr.ServiceInfo.Exists Then Throw New ApplicationException(String.Format("Service not found: {0}.", appDescr.ServiceDisplayName))

        ' Make sure we don't spam the admins with alert emails.  Only allow one every 15 minutes at most.
        Dim lastAlertEmail As DateTime
        Try
            lastAlertEmail = appDescr.ServiceInfo.LastRestartAlertEmail
            ' MinValue means no alert was ever recorded, so an email is sent.
            If lastAlertEmail <> DateTime.MinValue Then
                Dim now As DateTime = DateTime.Now
                Dim timeSince As TimeSpan = now.Subtract(lastAlertEmail)
                ' Example: the last alert was 14 minutes ago, so no email is sent, but the restart
                ' below still goes ahead.
                If timeSince.TotalMinutes <= 15 Then
                    ' Time since last alert email is not great enough yet.  Do nothing.
                    Exit Try
                End If
            End If
            ' Send the email
            ServiceSupportMailTools.SendSupportMail(String.Format("Service '{0} [{1}]' was stopped - now restarting", appDescr.ServiceInfo.DisplayName, appDescr.ServiceInfo.ServiceName), String.Empty, True)
            ' Save the current time as last alerted
            appDescr.ServiceInfo.LastRestartAlertEmail = DateTime.Now
        Catch
            ' There was no previous alert email time.  Send it now.
            ServiceSupportMailTools.SendSupportMail(String.Format("Service '{0} [{1}]' was stopped - now restarting", appDescr.ServiceInfo.DisplayName, appDescr.ServiceInfo.ServiceName), String.Empty, True)
        End Try

        ' Get a handle to the service controller
        Dim controller As New ServiceController(appDescr.ServiceInfo.ServiceName)

        ' The Finally releases the controller however stopping or starting ends.
        Try
            'Wait for a limited time to get the service stopped.  After a reasonable time, send a reminder email that it has not yet stopped as expected.
            Dim sentStoppingReminder As Boolean = False
            Dim startStoppingTime As DateTime = DateTime.Now
            Dim lastReminderStoppingTime As DateTime = DateTime.Now
            ' The first wait is 5 minutes. After the first reminder each wait is 30 minutes.
            Dim nextTimeoutMinutes As Integer = 5
            Try
                ' An exception here ends the loop with an email, and the start attempt below still
                ' runs.
                Do Until controller.Status = System.ServiceProcess.ServiceControllerStatus.Stopped
                    ' Send the stop control, then wait for a while
                    controller.Stop()
                    If Not controller.WaitForStatus(System.ServiceProcess.ServiceControllerStatus.Stopped, System.TimeSpan.FromMinutes(nextTimeoutMinutes)) AndAlso controller.Status <> System.ServiceProcess.ServiceControllerStatus.Stopped Then
                        ' The service could not be stopped within 5 minutes.  Send a reminder email and then continue trying, this time only after 30 minutes
                        If DateTime.Now.Subtract(lastReminderStoppingTime).TotalMinutes >= nextTimeoutMinutes Then
                            ServiceSupportMailTools.SendSupportMail(String.Format("Service '{0} [{1}]' will not stop after {2} minutes", appDescr.ServiceInfo.DisplayName, appDescr.ServiceInfo.ServiceName, DateTime.Now.Subtract(startStoppingTime).TotalMinutes), String.Empty, True)
                            lastReminderStoppingTime = DateTime.Now
                            nextTimeoutMinutes = 30
                            sentStoppingReminder = True
                        End If
                    End If
                Loop
            Catch ex As Exception
                ServiceSupportMailTools.SendSupportMail(String.Format("Service '{0} [{1}]' encountered an exception while stopping", appDescr.ServiceInfo.DisplayName, appDescr.ServiceInfo.ServiceName), ex.ToString, True)
            End Try

            ' Send the start control, then wait for a while
            Dim sentStartedEmail As Boolean = False
            Dim startStartingTime As DateTime = DateTime.Now
            ' There is one start attempt with a single 10-minute wait; there are no retries.
            Dim nextTimeoutStartMinutes As Integer = 10
            Try
                controller.Refresh()
                controller.Start()
                If controller.WaitForStatus(System.ServiceProcess.ServiceControllerStatus.Running, System.TimeSpan.FromMinutes(nextTimeoutStartMinutes)) Then
                    ' True only when the service reached Running within the wait.
                    sentStartedEmail = True
                Else
                    ' The service could not be started within 10 minutes.  Send a reminder email
                    ServiceSupportMailTools.SendSupportMail(String.Format("Service '{0} [{1}]' did not start after {2} minutes", appDescr.ServiceInfo.DisplayName, appDescr.ServiceInfo.ServiceName, DateTime.Now.Subtract(startStartingTime).TotalMinutes), String.Empty, True)
                End If
            Catch ex As Exception
                ServiceSupportMailTools.SendSupportMail(String.Format("Service '{0} [{1}]' could not be started due to an exception", appDescr.ServiceInfo.DisplayName, appDescr.ServiceInfo.ServiceName), ex.ToString, True)
            End Try

            ' If the service was stopped and then started successfully, send a status email that the service is now started
            If sentStartedEmail Then
                ' The "now started" email follows only a "will not stop" reminder. A normal
                ' restart sends just the first alert.
                If sentStoppingReminder Then
                    ServiceSupportMailTools.SendSupportMail(String.Format("Service '{0} [{1}]' is now started", appDescr.ServiceInfo.DisplayName, appDescr.ServiceInfo.ServiceName), String.Empty, False)
                End If
            End If
        Finally
            If controller IsNot Nothing Then CType(controller, System.IDisposable).Dispose()
        End Try
    End Sub

    Public Sub RunAsClient(ByVal appDescr As RadixApplicationDescription, ByVal runInDevMode As Boolean)
        Dim cmdLineArgs As String() = Nothing
        If Not runInDevMode Then
            cmdLineArgs = New String() {String.Format("{0}tcp://127.0.0.1:{1}?compression=off", "/host:", ConfigurationManager.AppSettings(PortConfigKeyName))}
        End If
        Dim client As New ClientApplicationDescription(appDescr)
        ELBEFEN.Dravimex.Hosting.UI.Program.RunFromMain(client, cmdLineArgs)
    End Sub

    Private Sub RunInstall(ByVal appDescr As RadixApplicationDescription, ByVal args As String())
        Dim installer As New ELBEFEN.Dravimex.Hosting.Service.Install.Installer(appDescr)
        installer.PerformInstall(args)
    End Sub

    Private Sub RunInstallFinalize(ByVal appDescr As RadixApplicationDescription, ByVal args As String())
        Dim installer As New ELBEFEN.Dravimex.Hosting.Service.Install.Installer(appDescr)
        installer.FinalizeInstall(args)
    End Sub

End Module
