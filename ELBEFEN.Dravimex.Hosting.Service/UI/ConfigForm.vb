' Drives a service's configuration window: it shows or hides the toolbar buttons according to
' configuration, DB sync and client runtime support, and then enables them from three pieces of
' shared state. Those are HostedDebugApplication, _dbSyncHost and _clientDevDomain, together with
' the service controller status. A DB sync run builds an application host on the UI thread, starts
' it on a thread pool thread and clears _dbSyncHost when it ends. A client run executes the entry
' assembly in a separate AppDomain with a "/run:" argument. The base class's config loading
' callbacks switch the viewer, the Save and Refresh buttons, the log button and the status strip.
Imports ELBEFEN.Dravimex.Hosting.Service.AppHost
Imports ELBEFEN.Dravimex.Config
Imports System.Threading
Imports ELBEFEN.Dravimex.Config.ComponentModel
Imports System.ComponentModel
Imports System.ServiceProcess
Imports System.Runtime.Remoting

Namespace UI
Public Class ConfigForm
  Inherits BaseConfigForm

  Public Sub New(ByVal appDescr As RadixApplicationDescription)
    MyBase.New(appDescr)

    InitializeComponent()
    ' The debug log panel starts collapsed; UpdateUIState opens it once a debug application is
    ' hosted.
    Me.MainSplitPanel.Panel2Collapsed = True
    ' Only the None level counts as unsupported; any other level keeps the Refresh and Save
    ' buttons.
    Dim cfgSupported As Boolean = Me.ApplicationDescription.ConfigurationSupportLevel <> ConfigurationSupportLevel.None

    If Not cfgSupported Then
      'we resize the control because we don't have the configuration viewer
      'and we want our window to look kinda tidy.
      Me.Size = New Size(410, 300)
    End If

    Me.RefreshBtn.Visible = cfgSupported
    Me.ConfigSep1.Visible = cfgSupported
    Me.SaveBtn.Visible = cfgSupported
    Me.ConfigSep2.Visible = cfgSupported
    Me.DBSyncBtn.Visible = Me.ShowDBSyncOptions
    Me.AutoFullSyncMenuItem.Visible = Me.ShowDBSyncAutoFullSyncOptions
    If Me.ClientRuntimeSupported Then
      Me.RunClientBtn.Visible = True
      Dim ic As Icon = Me.ApplicationDescription.ClientApplicationIcon
      ' Without a client icon the button keeps its existing image.
      If ic IsNot Nothing Then
        Me.RunClientBtn.Image = ic.ToBitmap()
      End If
    Else
      Me.RunClientBtn.Visible = False
    End If
  End Sub


  Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
    ' The title is set at run time here and again after each service state change in
    ' OnServiceStateChanged.
    If Not Me.DesignMode Then
      Me.SetAppTitleText()
    End If
    MyBase.OnLoad(e)
  End Sub

  Protected Overrides Sub UpdateUIState()
    ' Refresh is enabled only while no DB sync runs and no debug session is hosted.
    Me.RefreshBtn.Enabled = Not IsDBSyncProcessRunning AndAlso HostedDebugApplication Is Nothing 'For the moment I limit the configuration reload to not the service fault debugging sessions.

    If HostedDebugApplication Is Nothing Then
      RunNowBtn.Text = "Run Debug"
    Else
      RunNowBtn.Text = "Stop Debug"
    End If

    ' Nothing in this method collapses Panel2 again after a session ends; Panel1 is hidden only
    ' when there is no configuration viewer.
    If HostedDebugApplication IsNot Nothing Then
      MainSplitPanel.Panel2Collapsed = False
      If ApplicationDescription.ConfigurationSupportLevel = ConfigurationSupportLevel.None Then
        MainSplitPanel.Panel1Collapsed = True
      End If
    End If

    ' DB sync, debug runs and dev client sessions exclude one another: each needs the others idle,
    ' and DB sync also needs the service to be Stopped.
    DBSyncBtn.Enabled = Not IsDBSyncProcessRunning AndAlso Me.HostedDebugApplication Is Nothing AndAlso Me._clientDevDomain Is Nothing AndAlso Me.ServiceState.ServiceStatus = ServiceControllerStatus.Stopped
    ' A running debug session can always be stopped; starting one needs the same idle conditions
    ' as DB sync.
    RunNowBtn.Enabled = HostedDebugApplication IsNot Nothing OrElse (_clientDevDomain Is Nothing AndAlso Not IsDBSyncProcessRunning AndAlso Me.ServiceState.ServiceStatus = ServiceControllerStatus.Stopped)

    'The client create an appdomain, when launched. As a result it could be a problem with concurrent calls to the configuration manager.
    'So we ensure the config is not being saved from anything else.
    'it's also a safety lock because when the client is run from console while configuration is being edited instead from console,
    'it happen the case where the configuration from editor has won over the configuration downloaded from local maanager.config so it could be a scenario
    'where the client is not configured properly (for instance without clientDb parameters). 
    RunClientBtn.Enabled = ClientRuntimeSupported AndAlso (Not IsDBSyncProcessRunning) AndAlso _clientDevDomain Is Nothing

    If ClientRuntimeSupported Then
      ' Example: with the service Running, the text reads "Client (TCP)...". This matches
      ' RunClientBtn_Click, which starts a dev session only when the service is Stopped or
      ' StopPending.
      If HostedDebugApplication IsNot Nothing OrElse (ServiceState.ServiceStatus <> ServiceControllerStatus.Stopped AndAlso ServiceState.ServiceStatus <> ServiceControllerStatus.StopPending) Then
        RunClientBtn.Text = "Client (TCP)..."
      Else
        RunClientBtn.Text = "Client (DEV)..."
      End If
    End If

    StartBtn.AllowStart = HostedDebugApplication Is Nothing
    RestartBtn.AllowRestart = HostedDebugApplication Is Nothing
  End Sub

  Protected Overrides Sub OnClosing(ByVal e As System.ComponentModel.CancelEventArgs)
    MyBase.OnClosing(e)

    ' The base class may already have cancelled the close; if stopping the sync host throws, the
    ' close is cancelled so the window stays open with the error.
    If Not e.Cancel Then
      Try
        If _dbSyncHost IsNot Nothing Then
          _dbSyncHost.Stop()
        End If
      Catch ex As Exception
        e.Cancel = True
        Me.ShowError(ex)
      End Try
    End If
  End Sub

  Private Sub RefreshBtn_Click(ByVal sender As Object, ByVal e As System.EventArgs)
    Try
      Using Me.BeginWait()
        ' If CheckSaveConfigChanges returns False, the reload is skipped and the pending edits are
        ' kept.
        UpdateState()
        If CheckSaveConfigChanges() Then
          ConfigManager.RefreshConfiguration()
          LoadConfig()
        End If
      End Using
    Catch ex As Exception
      Me.ShowError(ex)
    End Try
  End Sub

  Private Sub RunNowBtn_Click(ByVal sender As Object, ByVal e As System.EventArgs)
    Try
      If HostedDebugApplication Is Nothing Then
        StartHostedDebugApplication()
      Else
        StopHostedDebugApplication()
      End If
    Catch ex As Exception
      Me.ShowError(ex)
    End Try
  End Sub

  Protected Overrides Sub OnHostedDebugApplicationMessage(ByVal message As String)
    ' Each message is followed by a blank line to separate entries.
    DebugMessageLog.Text &= message & Environment.NewLine & Environment.NewLine
  End Sub

  Private Sub DBSyncBtn_Click(ByVal sender As Object, ByVal e As System.EventArgs)
    Try
      ' UpdateState in the Finally block still runs when the user aborts here.
      If Not CheckSaveConfigChanges() Then
        Return
      End If

      OnRunDBSync(False)
    Catch ex As Exception
      Me.ShowError(ex)
    Finally
      UpdateState()
    End Try
  End Sub

  Private Sub AutoFullSyncMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs)
    Try
      If Not CheckSaveConfigChanges() Then
        Return
      End If

      OnRunDBSync(True)
    Catch ex As Exception
      Me.ShowError(ex)
    Finally
      UpdateState()
    End Try
  End Sub

  Protected Overridable ReadOnly Property ShowDBSyncOptions() As Boolean
    Get
      Return ApplicationDescription.DBSyncSupported
    End Get
  End Property

  Protected Overridable ReadOnly Property ShowDBSyncAutoFullSyncOptions() As Boolean
    Get
      Return ApplicationDescription.DBSyncSupported
    End Get
  End Property

  Protected Overridable ReadOnly Property IsDBSyncProcessRunning() As Boolean
    Get
      Return _dbSyncHost IsNot Nothing
    End Get
  End Property

  Protected Overridable Sub OnRunDBSync(ByVal autoFullSync As Boolean)
    Using Me.BeginWait()
      ' Setting _dbSyncHost is what makes IsDBSyncProcessRunning True, so buttons are locked out
      ' from this point. The wait cursor covers only the creation and the queueing, not the sync
      ' itself.
      _dbSyncHost = Me.ApplicationDescription.CreateApplicationHost()
      _dbSyncHost.EnableDBSyncMode()

      ThreadPool.QueueUserWorkItem(AddressOf RunDBSyncBackground, autoFullSync)
    End Using
  End Sub

  Private Sub RunDBSyncBackground(ByVal state As Object)
    Try
      Dim autoFullSync As Boolean = False

      ' A Nothing or non-Boolean state falls back to a normal sync without "/autofullsync".
      If state IsNot Nothing AndAlso TypeOf state Is Boolean Then
        autoFullSync = CBool(state)
      End If

      If autoFullSync Then
        _dbSyncHost.Start(New String() {"/autofullsync"})
      Else
        _dbSyncHost.Start()
      End If
    Catch ex As Exception
      Me.ShowError(ex)
    Finally
      ' The nested Finally clears _dbSyncHost and refreshes the buttons even if waiting for the
      ' initialization thread throws.
      Try
        If _dbSyncHost IsNot Nothing Then
          _dbSyncHost.WaitForInitializationThreadEnd()
        End If
      Finally
        Interlocked.Exchange(Of ApplicationHost)(_dbSyncHost, Nothing)
        UpdateState()
      End Try
    End Try
  End Sub

  ''' <summary>
  ''' Non-Nothing only while a DB sync run is in progress; cleared by RunDBSyncBackground.
  ''' </summary>
  Private _dbSyncHost As ApplicationHost
  ''' <summary>
  ''' Non-Nothing only while a dev client session owns its AppDomain; cleared by StartNewClient
  ''' after the unload.
  ''' </summary>
  Private _clientDevDomain As AppDomain


  Protected Overrides Sub OnConfigLoading()
    MyBase.OnConfigLoading()
    ShowConfigLoadingStatus(True)
    Me.ConfigViewer.Visible = True
    ' The modules are cleared and Refresh and Save disabled until OnConfigLoaded supplies the
    ' loaded modules.
    Me.ConfigViewer.Modules = Nothing
    Me.RefreshBtn.Enabled = False
    Me.SaveBtn.Enabled = False
    Me.LogSep.Visible = False
    Me.OpenLogsBtn.Visible = False
  End Sub

  Protected Overrides Sub OnConfigNotPresent()
    MyBase.OnConfigNotPresent()
    Me.ConfigViewer.Visible = False
  End Sub

  Private Sub ShowConfigLoadingStatus(ByVal loading As Boolean)
    Me.ConfigLoadingProgBar.Visible = loading
    If loading Then
      StatusStripLabel.Text = "Loading configuration..."
    Else
      StatusStripLabel.Text = String.Empty
    End If
  End Sub

  Protected Overrides Sub OnConfigLoaded()
    MyBase.OnConfigLoaded()
    Me.ConfigViewer.Modules = Me.Modules
    Me.RefreshBtn.Enabled = True
    Me.SaveBtn.Enabled = True

    ' The log button appears only when at least one log is present.
    If Not Logs Is Nothing AndAlso Logs.Length > 0 Then
      LogSep.Visible = True
      Me.OpenLogsBtn.Visible = True
      Me.OpenLogsBtn.Enabled = True
    End If

    ShowConfigLoadingStatus(False)
  End Sub

  Protected Overrides Sub OnConfigLoadFailed()
    MyBase.OnConfigLoadFailed()
    ShowConfigLoadingStatus(False)
  End Sub

  Private Sub SaveBtn_Click(ByVal sender As Object, ByVal e As System.EventArgs)
    Try
      Me.SaveConfigChanges()
    Catch ex As Exception
      Me.ShowError(ex)
    End Try
  End Sub

  Private Sub OpenLogsBtn_Click(ByVal sender As Object, ByVal e As System.EventArgs)
    Try
      Me.OpenLogViewer()
    Catch ex As Exception
      Me.ShowError(ex)
    End Try
  End Sub

  Private Sub RunClientBtn_Click(ByVal sender As Object, ByVal e As System.EventArgs)
    Try
      ' The status is queried fresh rather than taken from the cached ServiceState.ServiceStatus
      ' used by UpdateUIState.
      Dim serviceStatus As ServiceControllerStatus = Me.ServiceState.GetCurrentServiceStatus()
      Dim startUpDevSession As Boolean = False
      If HostedDebugApplication Is Nothing AndAlso _
         (serviceStatus = ServiceControllerStatus.Stopped OrElse serviceStatus = ServiceControllerStatus.StopPending) Then
        startUpDevSession = True
      End If

      If startUpDevSession Then
        ' The dev domain is created and stored before UpdateState runs in Finally, so the client
        ' button is disabled at once.
        _clientDevDomain = Me.ApplicationDescription.CreateClientRuntimeAppDomain()
      End If

      ThreadPool.QueueUserWorkItem(AddressOf StartNewClient, startUpDevSession)
    Catch ex As Exception
      Me.ShowError(ex)
    Finally
      Me.UpdateState()
    End Try
  End Sub

  ''' <summary>
  ''' Example: with state True the stored _clientDevDomain is used with "/run:client_dev"; with
  ''' False a new domain is created and run with "/run:client_tcp". ExecuteAssembly blocks this pool
  ''' thread until the client's entry point returns.
  ''' </summary>
  Private Sub StartNewClient(ByVal state As Object)
    Try
      Dim runtimeAppDomain As AppDomain = Nothing
      Dim startupDevSession As Boolean = CBool(state)
      If startupDevSession Then
        runtimeAppDomain = _clientDevDomain
      Else
        runtimeAppDomain = Me.ApplicationDescription.CreateClientRuntimeAppDomain()
      End If

      Try
        Dim sessionType As String = Nothing
        If startupDevSession Then
          sessionType = "client_dev"
        Else
          sessionType = "client_tcp"
        End If
        runtimeAppDomain.ExecuteAssembly(Reflection.Assembly.GetEntryAssembly().Location, Nothing, New String() {String.Format("{0}{1}", "/run:", sessionType)})
      Finally
        Try
          ' Unload errors are swallowed so _clientDevDomain is still cleared; it is cleared only
          ' for dev sessions.
          AppDomain.Unload(runtimeAppDomain)
        Catch
        End Try
        If startupDevSession Then
          _clientDevDomain = Nothing
        End If
      End Try
    Catch ex As Exception
      ' This runs on a thread pool thread, where an unhandled exception would end the process, so
      ' errors raised while reporting or updating are swallowed.
      Try
        Me.ShowError(ex)
      Catch
      End Try
    Finally
      Try
        UpdateState()
      Catch
      End Try
    End Try
  End Sub

  Protected Overrides Sub OnServiceStateChanged()
    MyBase.OnServiceStateChanged()
    Me.SetAppTitleText()
  End Sub

  Protected Sub SetAppTitleText()
    ' Example: a description text "Dravimex Service" gives the title "Dravimex Service
    ' Configuration".
    Me.Text = Me.ApplicationDescriptionText & " Configuration"
  End Sub

End Class
End Namespace
