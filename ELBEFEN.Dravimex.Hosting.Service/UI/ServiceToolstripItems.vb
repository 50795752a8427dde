Imports System.ComponentModel
Imports System.ServiceProcess

Namespace UI
    ''' <summary>
    ''' Base of the service buttons: follows a ServiceStateComponent, enables itself by
    ''' CanExecute, and reports errors through the hosting IConfigForm.
    ''' </summary>
    <ToolboxItem(False)> _
    Public MustInherit Class ServiceToolstripButton
        Inherits ToolStripButton

        ''' <summary>
        ''' The setter moves the StateChanged handler whenever this changes, so only the current
        ''' component drives the button.
        ''' </summary>
        Private _serviceStateComp As ServiceStateComponent

        Protected Sub New(ByVal text As String, ByVal image As Image)
            MyBase.New(text, image)
            ' Only the image is drawn, and magenta pixels in it are treated as transparent.
            Me.DisplayStyle = ToolStripItemDisplayStyle.Image
            Me.ImageTransparentColor = Color.Magenta
            ' The component is still Nothing here, so AndAlso stops before CanExecute; the derived
            ' class's fields, such as _allowStart, are not yet initialised at this point, and the
            ' button starts out disabled.
            UpdateUIState()
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            ' Detaching on dispose removes this button's handler from a component that may outlive
            ' it.
            If disposing Then Me.ServiceStateComponent = Nothing
            MyBase.Dispose(disposing)
        End Sub

        <Category("Design")> _
        <Browsable(True)> _
        Public Property ServiceStateComponent() As ServiceStateComponent
            Get
                Return _serviceStateComp
            End Get
            Set(ByVal value As ServiceStateComponent)
                ' The reference check prevents a repeated assignment of the same component from
                ' subscribing twice.
                If value IsNot _serviceStateComp Then
                    If _serviceStateComp IsNot Nothing Then RemoveHandler _serviceStateComp.StateChanged, AddressOf ServiceStateComponent_StateChanged
                    _serviceStateComp = value
                    If _serviceStateComp IsNot Nothing Then AddHandler _serviceStateComp.StateChanged, AddressOf ServiceStateComponent_StateChanged
                    UpdateUIState()
                End If
            End Set
        End Property

        Private Sub ServiceStateComponent_StateChanged(ByVal sender As Object, ByVal e As EventArgs)
            UpdateUIState()
        End Sub

        Protected Sub UpdateUIState()
            ' The installation check comes first, so CanExecute only ever sees an installed
            ' service. This is re-run on every state change and whenever a derived Allow property
            ' changes.
            MyBase.Enabled = _serviceStateComp IsNot Nothing AndAlso _serviceStateComp.IsServiceInstalled AndAlso CanExecute(_serviceStateComp)
        End Sub

        Protected MustOverride Function CanExecute(ByVal state As ServiceStateComponent) As Boolean
        Protected MustOverride Sub Execute(ByVal state As ServiceStateComponent)

        Protected Overrides Sub OnClick(ByVal e As EventArgs)
            MyBase.OnClick(e)
            If _serviceStateComp Is Nothing Then Return
            Dim form As IConfigForm = Nothing
            ' The window is found through the owning strip. A button with no owner, or on a form
            ' that is not an IConfigForm, runs without the wait cursor and reports errors through
            ' a plain message box.
            If Me.Owner IsNot Nothing Then form = TryCast(Me.Owner.FindForm(), IConfigForm)
            Try
                If form IsNot Nothing Then
                    ' The wait scope is disposed before the Catch runs, so the cursor is already
                    ' restored when the error appears.
                    Using form.BeginWait()
                        Execute(_serviceStateComp)
                    End Using
                Else
                    Execute(_serviceStateComp)
                End If
            Catch ex As Exception
                If form IsNot Nothing Then
                    form.ShowError(ex)
                Else
                    MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
            End Try
        End Sub

    End Class

    Public Class ServiceStartToolstripButton
        Inherits ServiceToolstripButton

        ''' <summary>
        ''' True unless a form turns it off; CanExecute reads it.
        ''' </summary>
        Private _allowStart As Boolean = True

        Public Sub New()
            MyBase.New("Start Service", Global.ELBEFEN.Dravimex.Hosting.Service.Properties.Resources.control_play_blue)
        End Sub

        ''' <summary>
        ''' False keeps the button disabled, e.g. while the application runs in-process.
        ''' </summary>
        <DefaultValue(True)> _
        Public Property AllowStart() As Boolean
            Get
                Return _allowStart
            End Get
            Set(ByVal value As Boolean)
                _allowStart = value
                ' Re-evaluates right away, so the change shows without waiting for a state change.
                UpdateUIState()
            End Set
        End Property

        Protected Overrides Function CanExecute(ByVal state As ServiceStateComponent) As Boolean
            ' Only a Stopped service can be started; Paused and the pending states keep the button
            ' disabled.
            Return _allowStart AndAlso state.ServiceStatus = ServiceControllerStatus.Stopped
        End Function

        Protected Overrides Sub Execute(ByVal state As ServiceStateComponent)
            state.StartService()
        End Sub
    End Class

    Public Class ServiceStopToolstripButton
        Inherits ServiceToolstripButton

        Public Sub New()
            MyBase.New("Stop Service", Global.ELBEFEN.Dravimex.Hosting.Service.Properties.Resources.control_stop)
        End Sub

        Protected Overrides Function CanExecute(ByVal state As ServiceStateComponent) As Boolean
            ' Only a Running service can be stopped from here; Paused or pending leaves the button
            ' disabled.
            Return state.ServiceStatus = ServiceControllerStatus.Running
        End Function

        Protected Overrides Sub Execute(ByVal state As ServiceStateComponent)
            state.StopService()
        End Sub
    End Class

    Public Class ServiceRestartToolstripButton
        Inherits ServiceToolstripButton

        Private _allowRestart As Boolean = True

        Public Sub New()
            MyBase.New("Restart Service", Global.ELBEFEN.Dravimex.Hosting.Service.Properties.Resources.stop_and_start)
        End Sub

        <DefaultValue(True)> _
        Public Property AllowRestart() As Boolean
            Get
                Return _allowRestart
            End Get
            Set(ByVal value As Boolean)
                _allowRestart = value
                UpdateUIState()
            End Set
        End Property

        Protected Overrides Function CanExecute(ByVal state As ServiceStateComponent) As Boolean
            ' A restart already under way disables the button, so a second click cannot begin
            ' another; Running with Restarting set still gives False.
            Return _allowRestart AndAlso Not state.Restarting AndAlso state.ServiceStatus = ServiceControllerStatus.Running
        End Function

        Protected Overrides Sub Execute(ByVal state As ServiceStateComponent)
            state.RestartService()
        End Sub
    End Class

    ''' <summary>
    ''' Status bar text of the service: "Not Installed" or its status.
    ''' </summary>
    Public Class ServiceStatusToolstripLabel
        Inherits ToolStripStatusLabel

        Private _serviceStateComp As ServiceStateComponent

        Public Sub New()
            ' No component is set yet, so the text starts as "Service: Not Installed".
            UpdateUIState()
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then Me.ServiceStateComponent = Nothing
            MyBase.Dispose(disposing)
        End Sub

        <Category("Design")> _
        <Browsable(True)> _
        Public Property ServiceStateComponent() As ServiceStateComponent
            Get
                Return _serviceStateComp
            End Get
            Set(ByVal value As ServiceStateComponent)
                If value IsNot _serviceStateComp Then
                    If _serviceStateComp IsNot Nothing Then RemoveHandler _serviceStateComp.StateChanged, AddressOf ServiceStateComponent_StateChanged
                    _serviceStateComp = value
                    If _serviceStateComp IsNot Nothing Then AddHandler _serviceStateComp.StateChanged, AddressOf ServiceStateComponent_StateChanged
                    UpdateUIState()
                End If
            End Set
        End Property

        Private Sub ServiceStateComponent_StateChanged(ByVal sender As Object, ByVal e As EventArgs)
            UpdateUIState()
        End Sub

        Private Sub UpdateUIState()
            Me.Text = "Service: " & GetStatusText(_serviceStateComp)
        End Sub

        Friend Shared Function GetStatusText(ByVal state As ServiceStateComponent) As String
            ' This is checked before ServiceStatus is read, so the status is asked only of an
            ' installed service. It is shared with ServiceHeadingPanel's title.
            If state Is Nothing OrElse Not state.IsServiceInstalled Then Return "Not Installed"
            ' Restarting wins over the controller status, so the stop and start phases of a
            ' restart both show as "Restarting".
            If state.Restarting Then Return "Restarting"
            Select Case state.ServiceStatus
                Case ServiceControllerStatus.ContinuePending : Return "Continuing"
                Case ServiceControllerStatus.Paused : Return "Paused"
                Case ServiceControllerStatus.PausePending : Return "Pausing"
                Case ServiceControllerStatus.Running : Return "Running"
                Case ServiceControllerStatus.StartPending : Return "Starting"
                Case ServiceControllerStatus.StopPending : Return "Stopping"
                ' Stopped and any status not listed above both read as "Stopped".
                Case Else : Return "Stopped"
            End Select
        End Function
    End Class
End Namespace
