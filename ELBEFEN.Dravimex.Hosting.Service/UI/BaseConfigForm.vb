Imports ELBEFEN.Dravimex.Config
Imports ELBEFEN.Dravimex.Config.ComponentModel
Imports ELBEFEN.Dravimex.Hosting.Service.AppHost
Imports ELBEFEN.Dravimex.Logging

Namespace UI
    ''' <summary>
    ''' Base of the host's windows: the service state of the application described, a wait cursor,
    ''' errors and information shown to the user, the config modules loaded through ConfigManager
    ''' and saved back to the .config, the logs, and the application hosted in-process for
    ''' debugging.
    ''' </summary>
    Public Class BaseConfigForm
        Inherits Form
        Implements IConfigForm

        Private ReadOnly _appDescr As RadixApplicationDescription
        Private ReadOnly _serviceState As ServiceStateComponent
        Private _modules As ConfigModule()
        Private _logs As LogInfo()
        Private _hostedDebugApplication As ApplicationHost
        Private _waitCount As Integer

        ' For the designer only.
        Protected Sub New()
            Me.New(Nothing)
        End Sub

        ''' <summary>
        ''' ServiceState exists once this returns, so a derived form's designer code can hand it to
        ''' its controls. The description reaches it when the form loads, unless the derived form
        ''' sets it earlier.
        ''' </summary>
        Public Sub New(ByVal appDescr As RadixApplicationDescription)
            _appDescr = appDescr
            _serviceState = New ServiceStateComponent()
            AddHandler _serviceState.StateChanged, AddressOf ServiceState_StateChanged
        End Sub

        Public ReadOnly Property ApplicationDescription() As RadixApplicationDescription Implements IConfigForm.ApplicationDescription
            Get
                Return _appDescr
            End Get
        End Property

        Public ReadOnly Property ServiceStateComponent() As ServiceStateComponent Implements IConfigForm.ServiceStateComponent
            Get
                Return _serviceState
            End Get
        End Property

        Protected ReadOnly Property ServiceState() As ServiceStateComponent
            Get
                Return _serviceState
            End Get
        End Property

        Protected ReadOnly Property ApplicationDescriptionText() As String
            Get
                Return RadixApplicationDescription.GetApplicationDescriptionText(_appDescr)
            End Get
        End Property

        Protected ReadOnly Property ClientRuntimeSupported() As Boolean
            Get
                Return _appDescr IsNot Nothing AndAlso _appDescr.ClientRuntimeSupported
            End Get
        End Property

        Protected Overrides Sub OnLoad(ByVal e As EventArgs)
            MyBase.OnLoad(e)
            If Not Me.DesignMode AndAlso _appDescr IsNot Nothing Then
                If _serviceState.ApplicationDescription Is Nothing Then
                    _serviceState.ApplicationDescription = _appDescr
                End If
                LoadConfig()
                UpdateState()
            End If
        End Sub

        ''' <summary>
        ''' Unsaved config changes are offered for saving first; Cancel keeps the window open.
        ''' </summary>
        Protected Overrides Sub OnClosing(ByVal e As System.ComponentModel.CancelEventArgs)
            MyBase.OnClosing(e)
            If Not e.Cancel Then
                Try
                    If Not CheckSaveConfigChanges() Then e.Cancel = True
                Catch ex As Exception
                    e.Cancel = True
                    ShowError(ex)
                End Try
            End If
        End Sub

        Protected Overrides Sub OnClosed(ByVal e As EventArgs)
            MyBase.OnClosed(e)
            Try
                StopHostedDebugApplication()
            Catch
            End Try
        End Sub

#Region " Wait, errors and information "

        ''' <summary>
        ''' Shows the wait cursor until the result is disposed; scopes nest.
        ''' </summary>
        Public Function BeginWait() As IDisposable Implements IConfigForm.BeginWait
            _waitCount += 1
            Me.UseWaitCursor = True
            Cursor.Current = Cursors.WaitCursor
            Return New WaitScope(Me)
        End Function

        Private Sub EndWait()
            _waitCount -= 1
            If _waitCount <= 0 Then
                _waitCount = 0
                Me.UseWaitCursor = False
                Cursor.Current = Cursors.Default
            End If
        End Sub

        Private Class WaitScope
            Implements IDisposable
            Private _form As BaseConfigForm
            Public Sub New(ByVal form As BaseConfigForm)
                _form = form
            End Sub
            Public Sub Dispose() Implements IDisposable.Dispose
                If _form IsNot Nothing Then
                    _form.EndWait()
                    _form = Nothing
                End If
            End Sub
        End Class

        ''' <summary>
        ''' May be called from any thread; the message is shown on the window's own.
        ''' </summary>
        Public Sub ShowError(ByVal ex As Exception) Implements IConfigForm.ShowError
            If Me.InvokeRequired Then
                Me.Invoke(New Action(Of Exception)(AddressOf ShowError), ex)
                Return
            End If
            MessageBox.Show(Me, ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Sub

        Public Sub ShowInformation(ByVal message As String)
            If Me.InvokeRequired Then
                Me.Invoke(New Action(Of String)(AddressOf ShowInformation), message)
                Return
            End If
            MessageBox.Show(Me, message, "Information", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Sub

#End Region

#Region " UI state "

        ''' <summary>
        ''' May be called from any thread; UpdateUIState runs on the window's own.
        ''' </summary>
        Protected Sub UpdateState()
            If Me.IsDisposed Then Return
            If Me.InvokeRequired Then
                Me.BeginInvoke(New MethodInvoker(AddressOf UpdateState))
                Return
            End If
            UpdateUIState()
        End Sub

        Protected Overridable Sub UpdateUIState()
        End Sub

        Private Sub ServiceState_StateChanged(ByVal sender As Object, ByVal e As EventArgs)
            OnServiceStateChanged()
        End Sub

        Protected Overridable Sub OnServiceStateChanged()
            UpdateState()
        End Sub

#End Region

#Region " Configuration "

        Protected ReadOnly Property Modules() As ConfigModule()
            Get
                Return _modules
            End Get
        End Property

        Protected ReadOnly Property Logs() As LogInfo()
            Get
                Return _logs
            End Get
        End Property

        ''' <summary>
        ''' Resolves the config modules the description asks for (none at level None) and the logs
        ''' there are. A failure is shown and reported to OnConfigLoadFailed.
        ''' </summary>
        Protected Sub LoadConfig()
            OnConfigLoading()
            Try
                Dim level As ConfigurationSupportLevel = _appDescr.ConfigurationSupportLevel
                If level = ConfigurationSupportLevel.None Then
                    _modules = Nothing
                    OnConfigNotPresent()
                ElseIf _appDescr.GetConfigurationTypes() IsNot Nothing Then
                    _modules = ConfigManager.ResolveConfigurationModules(level, _appDescr.GetConfigurationTypes())
                Else
                    _modules = ConfigManager.ResolveConfigurationModules(level, _appDescr.GetConfigurationAssemblies())
                End If
                _logs = LogProvider.ResolveLogs(_appDescr)
            Catch ex As Exception
                OnConfigLoadFailed()
                ShowError(ex)
                Return
            End Try
            OnConfigLoaded()
        End Sub

        Protected Overridable Sub OnConfigLoading()
        End Sub

        Protected Overridable Sub OnConfigNotPresent()
        End Sub

        Protected Overridable Sub OnConfigLoaded()
        End Sub

        Protected Overridable Sub OnConfigLoadFailed()
        End Sub

        ''' <summary>
        ''' True while a loaded module holds an edit not yet saved.
        ''' </summary>
        Public ReadOnly Property HasConfigChanges() As Boolean
            Get
                Return _modules IsNot Nothing AndAlso ConfigManager.HasChanges(_modules)
            End Get
        End Property

        ''' <summary>
        ''' Offers to save unsaved changes. Returns False when the user cancels, so the caller
        ''' stops what would drop them.
        ''' </summary>
        Protected Function CheckSaveConfigChanges() As Boolean
            If Not HasConfigChanges Then Return True
            Select Case MessageBox.Show(Me, "The configuration has unsaved changes. Save them?", "Save Changes", _
                                        MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)
                Case DialogResult.Yes
                    SaveConfigChanges()
                    Return True
                Case DialogResult.No
                    Return True
                Case Else
                    Return False
            End Select
        End Function

        ''' <summary>
        ''' Writes the edited settings to the .config and loads them again from it.
        ''' </summary>
        Protected Sub SaveConfigChanges()
            If _modules Is Nothing Then Return
            Using BeginWait()
                ConfigManager.SaveConfiguration(_modules)
                ConfigManager.RefreshConfiguration()
                LoadConfig()
            End Using
        End Sub

        Protected Sub OpenLogViewer()
            Dim viewer As New LogViewerForm(If(_logs, LogProvider.ResolveLogs(_appDescr)))
            viewer.Show(Me)
        End Sub

#End Region

#Region " Hosted debug application "

        ''' <summary>
        ''' The application run in-process by StartHostedDebugApplication; Nothing when none runs.
        ''' </summary>
        Protected ReadOnly Property HostedDebugApplication() As ApplicationHost
            Get
                Return _hostedDebugApplication
            End Get
        End Property

        ''' <summary>
        ''' Runs the application's service in a child domain of this process, as the debug run
        ''' mode does, and passes its log events to OnHostedDebugApplicationMessage.
        ''' </summary>
        Protected Sub StartHostedDebugApplication()
            If _hostedDebugApplication IsNot Nothing Then Return
            If Not CheckSaveConfigChanges() Then Return
            Using BeginWait()
                Dim host As ApplicationHost = _appDescr.CreateApplicationHost()
                AddHandler host.LogEvent, AddressOf HostedDebugApplication_LogEvent
                _hostedDebugApplication = host
                UpdateState()
                OnHostedDebugApplicationMessage("Starting " & ApplicationDescriptionText & "...")
                Try
                    host.Start()
                Catch
                    RemoveHandler host.LogEvent, AddressOf HostedDebugApplication_LogEvent
                    _hostedDebugApplication = Nothing
                    UpdateState()
                    Throw
                End Try
                OnHostedDebugApplicationMessage("Started.")
            End Using
        End Sub

        Protected Sub StopHostedDebugApplication()
            Dim host As ApplicationHost = _hostedDebugApplication
            If host Is Nothing Then Return
            _hostedDebugApplication = Nothing
            Using BeginWait()
                Try
                    host.Stop()
                Finally
                    RemoveHandler host.LogEvent, AddressOf HostedDebugApplication_LogEvent
                    If Not Me.IsDisposed Then
                        OnHostedDebugApplicationMessage("Stopped.")
                        UpdateState()
                    End If
                End Try
            End Using
        End Sub

        Private Sub HostedDebugApplication_LogEvent(ByVal message As String, ByVal type As EventLogEntryType)
            If Me.IsDisposed Then Return
            If Me.InvokeRequired Then
                Me.BeginInvoke(New Action(Of String)(AddressOf OnHostedDebugApplicationMessage), String.Format("{0}: {1}", type, message))
            Else
                OnHostedDebugApplicationMessage(String.Format("{0}: {1}", type, message))
            End If
        End Sub

        Protected Overridable Sub OnHostedDebugApplicationMessage(ByVal message As String)
        End Sub

#End Region

    End Class
End Namespace
