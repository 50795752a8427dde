Namespace UI
Partial Class ConfigForm
    Inherits ELBEFEN.Dravimex.Hosting.Service.UI.BaseConfigForm

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
      If disposing AndAlso components IsNot Nothing Then
        components.Dispose()
      End If
      MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Private Sub InitializeComponent()
      Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ConfigForm))
      Me.MainToolstrip = New System.Windows.Forms.ToolStrip()
      Me.RefreshBtn = New System.Windows.Forms.ToolStripButton()
      Me.ConfigSep1 = New System.Windows.Forms.ToolStripSeparator()
      Me.SaveBtn = New System.Windows.Forms.ToolStripButton()
      Me.ConfigSep2 = New System.Windows.Forms.ToolStripSeparator()
      Me.toolStripLabel1 = New System.Windows.Forms.ToolStripLabel()
      Me.StartBtn = New ELBEFEN.Dravimex.Hosting.Service.UI.ServiceStartToolstripButton()
      Me.RestartBtn = New ELBEFEN.Dravimex.Hosting.Service.UI.ServiceRestartToolstripButton()
      Me.StopBtn = New ELBEFEN.Dravimex.Hosting.Service.UI.ServiceStopToolstripButton()
      Me.ServiceInstallBtn = New ELBEFEN.Dravimex.Hosting.Service.UI.ServiceInstallStateToolstripButton()
      Me.toolStripSeparator4 = New System.Windows.Forms.ToolStripSeparator()
      Me.DBSyncBtn = New System.Windows.Forms.ToolStripSplitButton()
      Me.AutoFullSyncMenuItem = New System.Windows.Forms.ToolStripMenuItem()
      Me.RunNowBtn = New System.Windows.Forms.ToolStripButton()
      Me.RunClientBtn = New System.Windows.Forms.ToolStripButton()
      Me.LogSep = New System.Windows.Forms.ToolStripSeparator()
      Me.OpenLogsBtn = New System.Windows.Forms.ToolStripButton()
      Me.statusStrip1 = New System.Windows.Forms.StatusStrip()
      Me.ConfigLoadingProgBar = New System.Windows.Forms.ToolStripProgressBar()
      Me.StatusStripLabel = New System.Windows.Forms.ToolStripStatusLabel()
      Me.ServiceStatusLabel = New ELBEFEN.Dravimex.Hosting.Service.UI.ServiceStatusToolstripLabel()
      Me.ConfigViewer = New ELBEFEN.Dravimex.Config.UI.ConfigSystemViewer()
      Me.MainSplitPanel = New System.Windows.Forms.SplitContainer()
      Me.DebugMessageLog = New System.Windows.Forms.TextBox()
      Me.label1 = New System.Windows.Forms.Label()
      Me.serviceHeadingPanel1 = New ELBEFEN.Dravimex.Hosting.Service.UI.Controls.ServiceHeadingPanel()
      Me.MainToolstrip.SuspendLayout()
      Me.statusStrip1.SuspendLayout()
      Me.MainSplitPanel.Panel1.SuspendLayout()
      Me.MainSplitPanel.Panel2.SuspendLayout()
      Me.MainSplitPanel.SuspendLayout()
      Me.SuspendLayout()
      '
      'MainToolstrip
      '
      Me.MainToolstrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.RefreshBtn, Me.ConfigSep1, Me.SaveBtn, Me.ConfigSep2, Me.toolStripLabel1, Me.StartBtn, Me.RestartBtn, Me.StopBtn, Me.ServiceInstallBtn, Me.toolStripSeparator4, Me.DBSyncBtn, Me.RunNowBtn, Me.RunClientBtn, Me.LogSep, Me.OpenLogsBtn})
      Me.MainToolstrip.Location = New System.Drawing.Point(0, 0)
      Me.MainToolstrip.Name = "MainToolstrip"
      Me.MainToolstrip.Size = New System.Drawing.Size(674, 25)
      Me.MainToolstrip.TabIndex = 1
      '
      'RefreshBtn
      '
      Me.RefreshBtn.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
      Me.RefreshBtn.Enabled = False
      Me.RefreshBtn.Image = Global.ELBEFEN.Dravimex.Hosting.Service.Properties.Resources.refresh2
      Me.RefreshBtn.ImageTransparentColor = System.Drawing.Color.Magenta
      Me.RefreshBtn.Name = "RefreshBtn"
      Me.RefreshBtn.Size = New System.Drawing.Size(23, 22)
      Me.RefreshBtn.Text = "Refresh"
      Me.RefreshBtn.Visible = False
      AddHandler Me.RefreshBtn.Click, AddressOf Me.RefreshBtn_Click
      '
      'ConfigSep1
      '
      Me.ConfigSep1.Name = "ConfigSep1"
      Me.ConfigSep1.Size = New System.Drawing.Size(6, 25)
      Me.ConfigSep1.Visible = False
      '
      'SaveBtn
      '
      Me.SaveBtn.Enabled = False
      Me.SaveBtn.Image = Global.ELBEFEN.Dravimex.Hosting.Service.Properties.Resources.save
      Me.SaveBtn.ImageTransparentColor = System.Drawing.Color.Magenta
      Me.SaveBtn.Name = "SaveBtn"
      Me.SaveBtn.Size = New System.Drawing.Size(85, 22)
      Me.SaveBtn.Text = "Save Config"
      Me.SaveBtn.Visible = False
      AddHandler Me.SaveBtn.Click, AddressOf Me.SaveBtn_Click
      '
      'ConfigSep2
      '
      Me.ConfigSep2.Name = "ConfigSep2"
      Me.ConfigSep2.Size = New System.Drawing.Size(6, 25)
      Me.ConfigSep2.Visible = False
      '
      'toolStripLabel1
      '
      Me.toolStripLabel1.Name = "toolStripLabel1"
      Me.toolStripLabel1.Size = New System.Drawing.Size(46, 22)
      Me.toolStripLabel1.Text = "Service:"
      '
      'StartBtn
      '
      Me.StartBtn.Name = "StartBtn"
      Me.StartBtn.ServiceStateComponent = Me.ServiceState
      Me.StartBtn.Size = New System.Drawing.Size(23, 22)
      '
      'RestartBtn
      '
      Me.RestartBtn.Name = "RestartBtn"
      Me.RestartBtn.ServiceStateComponent = Me.ServiceState
      Me.RestartBtn.Size = New System.Drawing.Size(23, 22)
      '
      'StopBtn
      '
      Me.StopBtn.Name = "StopBtn"
      Me.StopBtn.ServiceStateComponent = Me.ServiceState
      Me.StopBtn.Size = New System.Drawing.Size(23, 22)
      '
      'ServiceInstallBtn
      '
      Me.ServiceInstallBtn.Name = "ServiceInstallBtn"
      Me.ServiceInstallBtn.ServiceStateComponent = Me.ServiceState
      Me.ServiceInstallBtn.Size = New System.Drawing.Size(29, 22)
      '
      'toolStripSeparator4
      '
      Me.toolStripSeparator4.Name = "toolStripSeparator4"
      Me.toolStripSeparator4.Size = New System.Drawing.Size(6, 25)
      '
      'DBSyncBtn
      '
      Me.DBSyncBtn.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.AutoFullSyncMenuItem})
      Me.DBSyncBtn.Enabled = False
      Me.DBSyncBtn.Image = Global.ELBEFEN.Dravimex.Hosting.Service.Properties.Resources.sync
      Me.DBSyncBtn.ImageTransparentColor = System.Drawing.Color.Magenta
      Me.DBSyncBtn.Name = "DBSyncBtn"
      Me.DBSyncBtn.Size = New System.Drawing.Size(75, 22)
      Me.DBSyncBtn.Text = "DBSync"
      Me.DBSyncBtn.ToolTipText = "Open the DBSync configuration (/run:dbsync)"
      Me.DBSyncBtn.Visible = False
      AddHandler Me.DBSyncBtn.ButtonClick, AddressOf Me.DBSyncBtn_Click
      '
      'AutoFullSyncMenuItem
      '
      Me.AutoFullSyncMenuItem.Image = Global.ELBEFEN.Dravimex.Hosting.Service.Properties.Resources.table_autocreate
      Me.AutoFullSyncMenuItem.Name = "AutoFullSyncMenuItem"
      Me.AutoFullSyncMenuItem.Size = New System.Drawing.Size(116, 22)
      Me.AutoFullSyncMenuItem.Text = "Full Sync"
      AddHandler Me.AutoFullSyncMenuItem.Click, AddressOf Me.AutoFullSyncMenuItem_Click
      '
      'RunNowBtn
      '
      Me.RunNowBtn.Enabled = False
      Me.RunNowBtn.Image = Global.ELBEFEN.Dravimex.Hosting.Service.Properties.Resources.lightning
      Me.RunNowBtn.ImageTransparentColor = System.Drawing.Color.Magenta
      Me.RunNowBtn.Name = "RunNowBtn"
      Me.RunNowBtn.Size = New System.Drawing.Size(80, 22)
      Me.RunNowBtn.Text = "Debug Run"
      Me.RunNowBtn.ToolTipText = "Execute the application in a child AppDoman (/run:inproc_ui)"
      AddHandler Me.RunNowBtn.Click, AddressOf Me.RunNowBtn_Click
      '
      'RunClientBtn
      '
      Me.RunClientBtn.Enabled = False
      Me.RunClientBtn.Image = CType(resources.GetObject("RunClientBtn.Image"), System.Drawing.Image)
      Me.RunClientBtn.ImageTransparentColor = System.Drawing.Color.Magenta
      Me.RunClientBtn.Name = "RunClientBtn"
      Me.RunClientBtn.Size = New System.Drawing.Size(66, 22)
      Me.RunClientBtn.Text = "Client..."
      Me.RunClientBtn.Visible = False
      AddHandler Me.RunClientBtn.Click, AddressOf Me.RunClientBtn_Click
      '
      'LogSep
      '
      Me.LogSep.Name = "LogSep"
      Me.LogSep.Size = New System.Drawing.Size(6, 25)
      Me.LogSep.Visible = False
      '
      'OpenLogsBtn
      '
      Me.OpenLogsBtn.Enabled = False
      Me.OpenLogsBtn.Image = Global.ELBEFEN.Dravimex.Hosting.Service.Properties.Resources.event_folder2
      Me.OpenLogsBtn.ImageTransparentColor = System.Drawing.Color.Magenta
      Me.OpenLogsBtn.Name = "OpenLogsBtn"
      Me.OpenLogsBtn.Size = New System.Drawing.Size(78, 22)
      Me.OpenLogsBtn.Text = "Open Logs"
      Me.OpenLogsBtn.Visible = False
      AddHandler Me.OpenLogsBtn.Click, AddressOf Me.OpenLogsBtn_Click
      '
      'statusStrip1
      '
      Me.statusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ConfigLoadingProgBar, Me.StatusStripLabel, Me.ServiceStatusLabel})
      Me.statusStrip1.Location = New System.Drawing.Point(0, 523)
      Me.statusStrip1.Name = "statusStrip1"
      Me.statusStrip1.Size = New System.Drawing.Size(674, 22)
      Me.statusStrip1.TabIndex = 2
      Me.statusStrip1.Text = "statusStrip1"
      '
      'ConfigLoadingProgBar
      '
      Me.ConfigLoadingProgBar.AutoSize = False
      Me.ConfigLoadingProgBar.Name = "ConfigLoadingProgBar"
      Me.ConfigLoadingProgBar.Size = New System.Drawing.Size(50, 16)
      Me.ConfigLoadingProgBar.Style = System.Windows.Forms.ProgressBarStyle.Marquee
      Me.ConfigLoadingProgBar.Visible = False
      '
      'StatusStripLabel
      '
      Me.StatusStripLabel.Name = "StatusStripLabel"
      Me.StatusStripLabel.Size = New System.Drawing.Size(533, 17)
      Me.StatusStripLabel.Spring = True
      Me.StatusStripLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
      '
      'ServiceStatusLabel
      '
      Me.ServiceStatusLabel.Name = "ServiceStatusLabel"
      Me.ServiceStatusLabel.ServiceStateComponent = Me.ServiceState
      Me.ServiceStatusLabel.Size = New System.Drawing.Size(126, 17)
      '
      'ConfigViewer
      '
      Me.ConfigViewer.Dock = System.Windows.Forms.DockStyle.Fill
      Me.ConfigViewer.Location = New System.Drawing.Point(0, 0)
      Me.ConfigViewer.Name = "ConfigViewer"
      Me.ConfigViewer.Padding = New System.Windows.Forms.Padding(3)
      Me.ConfigViewer.Size = New System.Drawing.Size(452, 471)
      Me.ConfigViewer.TabIndex = 3
      '
      'MainSplitPanel
      '
      Me.MainSplitPanel.Dock = System.Windows.Forms.DockStyle.Fill
      Me.MainSplitPanel.Location = New System.Drawing.Point(0, 52)
      Me.MainSplitPanel.Name = "MainSplitPanel"
      '
      'MainSplitPanel.Panel1
      '
      Me.MainSplitPanel.Panel1.Controls.Add(Me.ConfigViewer)
      '
      'MainSplitPanel.Panel2
      '
      Me.MainSplitPanel.Panel2.Controls.Add(Me.DebugMessageLog)
      Me.MainSplitPanel.Panel2.Controls.Add(Me.label1)
      Me.MainSplitPanel.Panel2.Padding = New System.Windows.Forms.Padding(0, 0, 3, 0)
      Me.MainSplitPanel.Size = New System.Drawing.Size(674, 471)
      Me.MainSplitPanel.SplitterDistance = 452
      Me.MainSplitPanel.TabIndex = 4
      '
      'DebugMessageLog
      '
      Me.DebugMessageLog.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                  Or System.Windows.Forms.AnchorStyles.Left) _
                  Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
      Me.DebugMessageLog.BorderStyle = System.Windows.Forms.BorderStyle.None
      Me.DebugMessageLog.Location = New System.Drawing.Point(2, 28)
      Me.DebugMessageLog.Multiline = True
      Me.DebugMessageLog.Name = "DebugMessageLog"
      Me.DebugMessageLog.ReadOnly = True
      Me.DebugMessageLog.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
      Me.DebugMessageLog.Size = New System.Drawing.Size(210, 440)
      Me.DebugMessageLog.TabIndex = 1
      '
      'label1
      '
      Me.label1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                  Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
      Me.label1.BackColor = System.Drawing.Color.DarkGray
      Me.label1.Font = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.label1.ForeColor = System.Drawing.Color.White
      Me.label1.Location = New System.Drawing.Point(2, 2)
      Me.label1.Name = "label1"
      Me.label1.Size = New System.Drawing.Size(210, 23)
      Me.label1.TabIndex = 0
      Me.label1.Text = "Debug Messages"
      Me.label1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
      '
      'serviceHeadingPanel1
      '
      Me.serviceHeadingPanel1.AutoSize = True
      Me.serviceHeadingPanel1.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
      Me.serviceHeadingPanel1.BorderColor = System.Drawing.Color.FromArgb(CType(CType(21, Byte), Integer), CType(CType(66, Byte), Integer), CType(CType(159, Byte), Integer))
      Me.serviceHeadingPanel1.Color1 = System.Drawing.Color.White
      Me.serviceHeadingPanel1.Color2 = System.Drawing.Color.FromArgb(CType(CType(247, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(92, Byte), Integer))
      Me.serviceHeadingPanel1.Dock = System.Windows.Forms.DockStyle.Top
      Me.serviceHeadingPanel1.Location = New System.Drawing.Point(0, 25)
      Me.serviceHeadingPanel1.Name = "serviceHeadingPanel1"
      Me.serviceHeadingPanel1.Padding = New System.Windows.Forms.Padding(5, 5, 0, 5)
      Me.serviceHeadingPanel1.ServiceStateComponent = Me.ServiceState
      Me.serviceHeadingPanel1.Size = New System.Drawing.Size(674, 27)
      Me.serviceHeadingPanel1.TabIndex = 6
      '
      'ConfigForm
      '
      Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
      Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
      Me.ClientSize = New System.Drawing.Size(674, 545)
      Me.Controls.Add(Me.MainSplitPanel)
      Me.Controls.Add(Me.statusStrip1)
      Me.Controls.Add(Me.serviceHeadingPanel1)
      Me.Controls.Add(Me.MainToolstrip)
      Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.Name = "ConfigForm"
      Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
      Me.Text = "ConfigForm"
      Me.MainToolstrip.ResumeLayout(False)
      Me.MainToolstrip.PerformLayout()
      Me.statusStrip1.ResumeLayout(False)
      Me.statusStrip1.PerformLayout()
      Me.MainSplitPanel.Panel1.ResumeLayout(False)
      Me.MainSplitPanel.Panel2.ResumeLayout(False)
      Me.MainSplitPanel.Panel2.PerformLayout()
      Me.MainSplitPanel.ResumeLayout(False)
      Me.ResumeLayout(False)
      Me.PerformLayout()

    End Sub
    Private MainToolstrip As System.Windows.Forms.ToolStrip
    Private RefreshBtn As System.Windows.Forms.ToolStripButton
    Private ConfigSep1 As System.Windows.Forms.ToolStripSeparator
    Private SaveBtn As System.Windows.Forms.ToolStripButton
    Private ConfigSep2 As System.Windows.Forms.ToolStripSeparator
    Private StartBtn As ServiceStartToolstripButton
    Private StopBtn As ServiceStopToolstripButton
    Private toolStripSeparator4 As System.Windows.Forms.ToolStripSeparator
    Private toolStripLabel1 As System.Windows.Forms.ToolStripLabel
    Private ServiceInstallBtn As ServiceInstallStateToolstripButton
    Private statusStrip1 As System.Windows.Forms.StatusStrip
    Private StatusStripLabel As System.Windows.Forms.ToolStripStatusLabel
    Private ServiceStatusLabel As ServiceStatusToolstripLabel
    Private ConfigViewer As ELBEFEN.Dravimex.Config.UI.ConfigSystemViewer
    Private MainSplitPanel As System.Windows.Forms.SplitContainer
    Private label1 As System.Windows.Forms.Label
    Private DebugMessageLog As System.Windows.Forms.TextBox
    Private LogSep As System.Windows.Forms.ToolStripSeparator
    Private OpenLogsBtn As System.Windows.Forms.ToolStripButton
    Private RunClientBtn As System.Windows.Forms.ToolStripButton
    Private ConfigLoadingProgBar As System.Windows.Forms.ToolStripProgressBar
    Private DBSyncBtn As System.Windows.Forms.ToolStripSplitButton
    Private RunNowBtn As System.Windows.Forms.ToolStripButton
    Private AutoFullSyncMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private serviceHeadingPanel1 As ELBEFEN.Dravimex.Hosting.Service.UI.Controls.ServiceHeadingPanel
    Private RestartBtn As ServiceRestartToolstripButton
End Class
End Namespace
