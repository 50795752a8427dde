' Tracks whether the application's Windows service is installed and what its status is, raising
' StateChanged when either changes. RefreshState reads the install flag from the application
' description. It points the ServiceController at the service name and runs a polling timer only
' while the service is installed, then reads the status. Each timer tick repeats that status read.
' Hold counting gathers the changes made inside RefreshState into one event at its end. Install,
' remove and start-type changes save the service info, reload it and refresh. A restart stops the
' service and starts it again once polling sees Stopped.
Imports System.Windows.Forms
Imports System.ComponentModel

Namespace UI
Public Class ServiceStateComponent
    Inherits Component
    ''' <summary>
    ''' Polling period in milliseconds for the Windows Forms timer, which ticks on the UI thread.
    ''' </summary>
    Private Const ServiceRefreshIntervalDefault As Integer = 1000
    Public Sub New()
        Me.ServiceUpdateTimer = New System.Windows.Forms.Timer
        ServiceUpdateTimer.Interval = ServiceRefreshIntervalDefault
        AddHandler ServiceUpdateTimer.Tick, AddressOf ServiceUpdateTimer_Tick
        ' Polling stays off until RefreshState finds an installed service.
        Me.ServiceUpdateTimer.Enabled = False
        ServiceController = New System.ServiceProcess.ServiceController
    End Sub
    Public Sub New(ByVal container As System.ComponentModel.IContainer)
        Me.New()
        ' Adding to the container ties this component's disposal to the container's.
        container.Add(Me)
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If ServiceUpdateTimer IsNot Nothing Then
                ServiceUpdateTimer.Dispose()
            End If
            If ServiceController IsNot Nothing Then
                ServiceController.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub
    Private ServiceUpdateTimer As Timer
    Private ServiceController As System.ServiceProcess.ServiceController
    Private _appDescr As RadixApplicationDescription

    <System.ComponentModel.Browsable(False)> _
    <System.ComponentModel.DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Property ApplicationDescription() As RadixApplicationDescription
        Get
            Return _appDescr
        End Get
        Set(ByVal value As RadixApplicationDescription)
            If Not value Is ApplicationDescription Then
                _appDescr = value
                ' Forces one StateChanged at the end of RefreshState, even if the install flag and
                ' status stay the same. Example: switching between two descriptions whose services
                ' are both absent still notifies listeners.
                _stateChanged = True
                RefreshState()
            End If
        End Set
    End Property

    <Browsable(True)> _
    <Category("Service")> _
    <DefaultValue(ServiceRefreshIntervalDefault)> _
    Public Property ServiceRefreshInterval() As Integer
        Get
            Return Me.ServiceUpdateTimer.Interval
        End Get
        Set(ByVal value As Integer)
            Me.ServiceUpdateTimer.Interval = value
        End Set
    End Property

    ''' <summary>
    ''' Holding keeps UpdateIsServiceInstalled and UpdateServiceInfo from raising separate events.
    ''' The Finally release raises a single StateChanged if either of them marked a change.
    ''' </summary>
    Public Sub RefreshState()
        HoldStateChanges = True
        Try
            UpdateIsServiceInstalled()
            If IsServiceInstalled Then
                ' _appDescr is not Nothing here, because IsServiceInstalled is True only when the
                ' description and its ServiceInfo exist.
                ServiceController.ServiceName = _appDescr.ServiceInfo.ServiceName
                Me.ServiceUpdateTimer.Enabled = True
            Else
                Try
                    ServiceController.Close()
                Catch ex As NotImplementedException
                    ' Mono's ServiceController has no Close; with no service there is nothing open.
                End Try
                Me.ServiceUpdateTimer.Enabled = False
            End If
            UpdateServiceInfo()
        Finally
            HoldStateChanges = False
        End Try
    End Sub
    Private Sub ServiceUpdateTimer_Tick(ByVal sender As Object, ByVal e As EventArgs)
        UpdateServiceInfo()
    End Sub
    Private Sub UpdateServiceInfo()
        ' Stopped is reported when the service is not installed, or when Refresh or Status throws,
        ' because the empty Catch keeps this default.
        Dim state As System.ServiceProcess.ServiceControllerStatus = System.ServiceProcess.ServiceControllerStatus.Stopped
        Try
            If IsServiceInstalled Then
                ServiceController.Refresh()
                state = ServiceController.Status
            End If
        Catch
        End Try
        SetServiceStatus(state)
    End Sub

    Private _isServiceInstalled As Boolean
    <System.ComponentModel.Browsable(False)> _
    Public ReadOnly Property IsServiceInstalled() As Boolean
        Get
            Return _isServiceInstalled
        End Get
    End Property
    Private Sub UpdateIsServiceInstalled()
        ' AndAlso stops at the first missing piece, so a null description or ServiceInfo counts as
        ' not installed rather than failing.
        Dim value As Boolean = _appDescr IsNot Nothing AndAlso _
            Me._appDescr.ServiceInfo IsNot Nothing AndAlso _
            Me._appDescr.ServiceInfo.Exists
        If value <> IsServiceInstalled Then
            _isServiceInstalled = value
            OnStateChanged()
        End If
    End Sub
    Public Function GetCurrentServiceStatus() As System.ServiceProcess.ServiceControllerStatus
        ' Rereads state first, so the returned status is current rather than the last polled
        ' value.
        RefreshState()
        Return ServiceStatus
    End Function

    Private _serviceStatus As System.ServiceProcess.ServiceControllerStatus = System.ServiceProcess.ServiceControllerStatus.Stopped

    <Browsable(False)> _
    Public ReadOnly Property ServiceStatus() As System.ServiceProcess.ServiceControllerStatus
        Get
            Return _serviceStatus
        End Get
    End Property
    Private Sub SetServiceStatus(ByVal value As System.ServiceProcess.ServiceControllerStatus)
        If Not ServiceStatus = value Then
            _serviceStatus = value
            ' Restart completion: the first time the status changes to Stopped while _restarting
            ' is set, the flag clears and StartService runs, and a start failure is dropped.
            ' Example: after RestartService, ticks see Stopping and then Stopped, which triggers
            ' the start.
            If _serviceStatus = System.ServiceProcess.ServiceControllerStatus.Stopped AndAlso _restarting Then
                _restarting = False
                _stateChanged = True
                Try
                    StartService()
                Catch
                End Try
            End If
            OnStateChanged()
        End If
    End Sub

    Private _stateChangeHolds As Integer
    Private _stateChanged As Boolean
    ''' <summary>
    ''' A counter rather than a flag, so nested holds release only when the outermost one ends. This
    ''' happens when StartService runs RefreshState from inside another RefreshState. Setting False
    ''' with no hold throws.
    ''' </summary>
    Private Property HoldStateChanges() As Boolean
        Get
            Return _stateChangeHolds > 0
        End Get
        Set(ByVal value As Boolean)
            If value Then
                _stateChangeHolds += 1
            Else
                If Not HoldStateChanges Then Throw New InvalidOperationException
                _stateChangeHolds -= 1
                If Not HoldStateChanges AndAlso _stateChanged Then
                    OnStateChanged()
                End If
            End If
        End Set
    End Property
    ''' <summary>
    ''' While held, this only records that a change happened. Otherwise it clears the mark and
    ''' raises the event at once.
    ''' </summary>
    Private Sub OnStateChanged()
        If HoldStateChanges Then
            _stateChanged = True
        Else
            _stateChanged = False
            OnStateChanged(EventArgs.Empty)
        End If
    End Sub
    Protected Overridable Sub OnStateChanged(ByVal e As EventArgs)
        RaiseEvent StateChanged(Me, e)
    End Sub
    Public Event StateChanged As EventHandler

    Public Sub StartService()
        ServiceController.Start()
        RefreshState()
    End Sub

    Public Sub RestartService()
        ServiceController.Stop()
        ' Set after Stop returns, so SetServiceStatus starts the service again when polling
        ' reaches Stopped.
        _restarting = True
        _stateChanged = True
        RefreshState()
    End Sub

    Private _restarting As Boolean
    Public ReadOnly Property Restarting() As Boolean
        Get
            Return _restarting
        End Get
    End Property

    Public Sub StopService()
        ServiceController.Stop()
        RefreshState()
    End Sub

    Public Sub InstallService()
        OnInstallingService()
        RefreshAppDescrServiceInfo()
        ' Reloads service info first, so the existence check does not rest on stale data.
        If IsServiceInstalled Then Throw New InvalidOperationException("The service already exists.")
        Dim newInfo As ServiceInfo = ApplicationDescription.CreateNewServiceInfo
        If ApplicationDescription.CustomizeServiceInstall Then
            Using customize As New UI.ServiceInstallCustomizationForm
                customize.DisplayName = newInfo.DisplayName
                customize.Description = newInfo.Description
                If customize.ShowDialog = DialogResult.OK Then
                    newInfo.DisplayName = customize.DisplayName
                    newInfo.Description = customize.Description
                Else
                    ' Cancelling the dialog returns without saving, so nothing is installed.
                    Return
                End If
            End Using
        End If
        newInfo.Save()
        ' Reloading lets RefreshState see the newly saved service, set the install flag and start
        ' polling.
        RefreshAppDescrServiceInfo()
    End Sub

    Public Sub RemoveService()
        RefreshAppDescrServiceInfo()
        If Not IsServiceInstalled Then Throw New InvalidOperationException("The service does not exist.")
        ApplicationDescription.ServiceInfo.Remove()
        RefreshAppDescrServiceInfo()
    End Sub

    Protected Overridable Sub OnInstallingService()
        RaiseEvent InstallingService(Me, EventArgs.Empty)
    End Sub

    Public Event InstallingService As EventHandler

    <Browsable(False)> _
    Public ReadOnly Property IsAutomaticStartupEnabled() As Boolean
        Get
            ' Returns False for an uninstalled service without touching ServiceInfo, which may
            ' then be Nothing.
            Return IsServiceInstalled AndAlso _appDescr.ServiceInfo.StartType = ServiceInfo.StartupTypes.Automatic
        End Get
    End Property
    ''' <summary>
    ''' Requires an installed service: _appDescr and its ServiceInfo must not be Nothing.
    ''' </summary>
    Public Sub EnableAutomaticStartup()
        _appDescr.ServiceInfo.StartType = ServiceInfo.StartupTypes.Automatic
        SaveAndUpdateServiceInfo()
    End Sub
    Public Sub DisableAutomaticStartup()
        _appDescr.ServiceInfo.StartType = ServiceInfo.StartupTypes.Manual
        SaveAndUpdateServiceInfo()
    End Sub
    Private Sub SaveAndUpdateServiceInfo()
        _appDescr.ServiceInfo.Save()
        RefreshAppDescrServiceInfo()
    End Sub
    Public Sub RefreshAppDescrServiceInfo()
        ' Requires ApplicationDescription to be set. Afterwards RefreshState recomputes the
        ' install flag, the timer and the status.
        _appDescr.RefreshServiceInfo()
        RefreshState()
    End Sub
End Class
End Namespace
