' A toolbar drop-down that installs or removes the application's Windows service and toggles its
' automatic start, acting through an assigned ServiceStateComponent. Assigning the component
' subscribes to its StateChanged event. Each change reruns UpdateUIState, which shows either the
' install or the uninstall item and syncs the auto-start mark. Menu clicks call the component
' inside the hosting form's wait scope. Errors go to that form when it implements IConfigForm,
' otherwise to a message box.
Imports System.Windows.Forms
Imports System.ComponentModel
Imports System.Drawing

Namespace UI
Public Class ServiceInstallStateToolstripButton
    Inherits ToolStripDropDownButton

    Public Sub New()
        InitializeComponent()
    End Sub
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            ' Goes through the property setter, which unhooks StateChanged so the component stops
            ' referencing this button after disposal.
            Me.ServiceStateComponent = Nothing
        End If
        MyBase.Dispose(disposing)
    End Sub
    ''' <summary>
    ''' The default matches the text set in InitializeComponent, so the designer does not serialize
    ''' it as a change.
    ''' </summary>
    <System.ComponentModel.DefaultValue("Installation")> _
    Public Overrides Property Text() As String
        Get
            Return MyBase.Text
        End Get
        Set(ByVal value As String)
            MyBase.Text = value
        End Set
    End Property
    <System.ComponentModel.DefaultValue("Manage Service Installation")> _
    Public Property ToolTipText() As String
        Get
            Return MyBase.ToolTipText
        End Get
        Set(ByVal value As String)
            MyBase.ToolTipText = value
        End Set
    End Property
    ''' <summary>
    ''' Hidden from the property grid and designer output because InitializeComponent assigns the
    ''' image itself.
    ''' </summary>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    <Browsable(False)> _
    Public Overrides Property Image() As System.Drawing.Image
        Get
            Return MyBase.Image
        End Get
        Set(ByVal value As System.Drawing.Image)
            MyBase.Image = value
        End Set
    End Property

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    <Browsable(False)> _
    Public Shadows Property ImageTransparentColor() As System.Drawing.Color
        Get
            Return MyBase.ImageTransparentColor
        End Get
        Set(ByVal value As System.Drawing.Color)
            MyBase.ImageTransparentColor = value
        End Set
    End Property
    <Browsable(False)> _
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Overrides Property DisplayStyle() As ToolStripItemDisplayStyle
        Get
            Return MyBase.DisplayStyle
        End Get
        Set(ByVal value As ToolStripItemDisplayStyle)
            MyBase.DisplayStyle = value
        End Set
    End Property


    Private Sub InitializeComponent()
        Me.InstallServiceMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.UninstallServiceMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.toolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator
        Me.AutoStartServiceMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.InstallServiceMenuItem, Me.UninstallServiceMenuItem, Me.toolStripSeparator2, Me.AutoStartServiceMenuItem})
        Me.Image = Global.ELBEFEN.Dravimex.Hosting.Service.Properties.Resources.service2
        Me.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.Size = New System.Drawing.Size(29, 22)
        Me.Text = "Installation"
        Me.ToolTipText = "Manage Service Installation"
        '
        'InstallServiceMenuItem
        '
        Me.InstallServiceMenuItem.Image = Global.ELBEFEN.Dravimex.Hosting.Service.Properties.Resources.service2
        Me.InstallServiceMenuItem.Name = "InstallServiceMenuItem"
        Me.InstallServiceMenuItem.Size = New System.Drawing.Size(167, 22)
        Me.InstallServiceMenuItem.Text = "Install Service"
        AddHandler InstallServiceMenuItem.Click, AddressOf InstallServiceMenuItem_Click
        '
        'UninstallServiceMenuItem
        '
        Me.UninstallServiceMenuItem.Image = Global.ELBEFEN.Dravimex.Hosting.Service.Properties.Resources.delete2
        Me.UninstallServiceMenuItem.Name = "UninstallServiceMenuItem"
        Me.UninstallServiceMenuItem.Size = New System.Drawing.Size(167, 22)
        Me.UninstallServiceMenuItem.Text = "Un-Install Service"
        AddHandler UninstallServiceMenuItem.Click, AddressOf UninstallServiceMenuItem_Click
        '
        'toolStripSeparator2
        '
        Me.toolStripSeparator2.Name = "toolStripSeparator2"
        Me.toolStripSeparator2.Size = New System.Drawing.Size(164, 6)
        '
        'AutoStartServiceMenuItem
        '
        Me.AutoStartServiceMenuItem.Image = Global.ELBEFEN.Dravimex.Hosting.Service.Properties.Resources.playingrun
        Me.AutoStartServiceMenuItem.Name = "AutoStartServiceMenuItem"
        Me.AutoStartServiceMenuItem.Size = New System.Drawing.Size(167, 22)
        Me.AutoStartServiceMenuItem.Text = "Auto Start Service"
        AddHandler AutoStartServiceMenuItem.Click, AddressOf AutoStartServiceMenuItem_Click
    End Sub

    Private InstallServiceMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private UninstallServiceMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private toolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Private AutoStartServiceMenuItem As System.Windows.Forms.ToolStripMenuItem


    Private _serviceStateComp As ServiceStateComponent


    <Category("Design")> _
    <Browsable(True)> _
    Public Property ServiceStateComponent() As ServiceStateComponent
        Get
            Return _serviceStateComp
        End Get
        Set(ByVal value As ServiceStateComponent)
            ' This is a reference comparison. Assigning the same component again does nothing,
            ' which avoids a second handler subscription.
            If Not value Is ServiceStateComponent Then
                If ServiceStateComponent IsNot Nothing Then
                    RemoveHandler ServiceStateComponent.StateChanged, AddressOf ServiceStateComponent_StateChanged
                End If
                _serviceStateComp = value
                If ServiceStateComponent IsNot Nothing Then
                    AddHandler ServiceStateComponent.StateChanged, AddressOf ServiceStateComponent_StateChanged
                End If
                ' Runs even when value is Nothing, which disables the button through
                ' _serviceEnabled.
                UpdateUIState()
            End If
        End Set
    End Property
    Private ReadOnly Property ApplicationDescription() As RadixApplicationDescription
        Get
            If ServiceStateComponent IsNot Nothing Then
                Return ServiceStateComponent.ApplicationDescription
            End If
            Return Nothing
        End Get
    End Property

    Private Sub ServiceStateComponent_StateChanged(ByVal sender As Object, ByVal e As EventArgs)
        UpdateUIState()
    End Sub

    Private _baseEnabled As Boolean = True
    Private _serviceEnabled As Boolean = True
    ''' <summary>
    ''' In design mode the state follows only the set value. At run time it also needs a component
    ''' and a completed UpdateUIState. Example: with Enabled set True and no component, it reads
    ''' False.
    ''' </summary>
    Public Overrides Property Enabled() As Boolean
        Get
            Return _baseEnabled AndAlso (Me.DesignMode OrElse (Me.ServiceStateComponent IsNot Nothing AndAlso _serviceEnabled))
        End Get
        Set(ByVal value As Boolean)
            _baseEnabled = value
            UpdateBaseEnabled()
        End Set
    End Property
    Private Sub UpdateBaseEnabled()
        ' Pushes the combined value from the Enabled getter into the base item, so painting and
        ' clicks follow it.
        MyBase.Enabled = Enabled
    End Sub

    Private Sub UpdateUIState()
        If Me.ServiceStateComponent Is Nothing Then
            _serviceEnabled = False
        Else
            _serviceEnabled = True
            ' Exactly one of Install and Un-Install is visible. Auto start can be toggled only for
            ' an installed service, and its mark mirrors the saved start type.
            InstallServiceMenuItem.Visible = Not ServiceStateComponent.IsServiceInstalled
            UninstallServiceMenuItem.Visible = ServiceStateComponent.IsServiceInstalled
            AutoStartServiceMenuItem.Enabled = ServiceStateComponent.IsServiceInstalled
            AutoStartServiceMenuItem.Checked = ServiceStateComponent.IsAutomaticStartupEnabled
        End If
        UpdateBaseEnabled()
    End Sub
    Private Sub InstallServiceMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)
        Try
            ' Leaves silently when no component or application description is set.
            If Me.ServiceStateComponent Is Nothing OrElse ApplicationDescription Is Nothing Then
                Return
            End If
            ' The wait scope is disposed even when the call throws, before the Catch shows the
            ' error.
            Using BeginWait()
                Me.ServiceStateComponent.InstallService()
            End Using
        Catch x As Exception
            ShowError(x)
        End Try
    End Sub
    Private Sub UninstallServiceMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)
        Try
            If Me.ServiceStateComponent Is Nothing OrElse ApplicationDescription Is Nothing Then
                Return
            End If
            Using BeginWait()
                Me.ServiceStateComponent.RemoveService()
            End Using
        Catch x As Exception
            ShowError(x)
        End Try
    End Sub


    Private Sub AutoStartServiceMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)
        Try
            If Me.ServiceStateComponent Is Nothing OrElse ApplicationDescription Is Nothing Then
                Return
            End If
            ' Thrown so the user sees the message through ShowError below.
            If Not ServiceStateComponent.IsServiceInstalled Then
                Throw New ApplicationException("The service does not exist.")
            End If

            Using BeginWait()
                ' The opposite of the check mark decides which call runs; the mark follows once the call succeeds.
                Dim enableAutoStart As Boolean = Not AutoStartServiceMenuItem.Checked
                If enableAutoStart Then
                    ServiceStateComponent.EnableAutomaticStartup()
                Else
                    ServiceStateComponent.DisableAutomaticStartup()
                End If
                AutoStartServiceMenuItem.Checked = enableAutoStart
            End Using
        Catch x As Exception
            ShowError(x)
        End Try
    End Sub



    ''' <summary>
    ''' Uses the owning form's wait scope when the form implements IConfigForm. Otherwise it returns
    ''' a do-nothing disposable, so callers can always use Using.
    ''' </summary>
    Protected Function BeginWait() As IDisposable
        If Me.Parent IsNot Nothing Then
            Dim form As IConfigForm = TryCast(Me.Parent.FindForm(), IConfigForm)
            If form IsNot Nothing Then
                Return form.BeginWait()
            End If
        End If
        Return New NullDisposable
    End Function
    ''' <summary>
    ''' Dispose does nothing; this lets BeginWait return a usable object without a form.
    ''' </summary>
    Private Class NullDisposable
        Implements IDisposable
        Public Sub Dispose() Implements System.IDisposable.Dispose
        End Sub
    End Class
    ''' <summary>
    ''' Prefers the form's own error display, otherwise a message box owned by the parent. With no
    ''' Parent, the error is not shown.
    ''' </summary>
    Protected Sub ShowError(ByVal ex As Exception)
        If Me.Parent IsNot Nothing Then
            Dim form As IConfigForm = TryCast(Me.Parent.FindForm(), IConfigForm)
            If form IsNot Nothing Then
                form.ShowError(ex)
            Else
                MessageBox.Show(Me.Parent, ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        End If
    End Sub

End Class
End Namespace
