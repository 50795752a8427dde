Namespace Install.Definition.UI
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FolderListView
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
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
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.FolderList = New System.Windows.Forms.ListView
        Me.ListImages = New System.Windows.Forms.ImageList(Me.components)
        Me.SplitPanel = New System.Windows.Forms.SplitContainer
        Me.PropGrid = New System.Windows.Forms.PropertyGrid
        Me.ListToolstrip = New ELBEFEN.Dravimex.Tools.UI.Controls.Toolstrip
        Me.NewFolderBtn = New System.Windows.Forms.ToolStripButton
        Me.NewFileBtn = New System.Windows.Forms.ToolStripButton
        Me.ParentSelectBtn = New System.Windows.Forms.ToolStripButton
        Me.toolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator
        Me.InstallExcludeBtn = New System.Windows.Forms.ToolStripButton
        Me.SplitPanel.Panel1.SuspendLayout()
        Me.SplitPanel.Panel2.SuspendLayout()
        Me.SplitPanel.SuspendLayout()
        Me.ListToolstrip.SuspendLayout()
        Me.SuspendLayout()
        '
        'FolderList
        '
        Me.FolderList.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.FolderList.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FolderList.HideSelection = False
        Me.FolderList.Location = New System.Drawing.Point(0, 0)
        Me.FolderList.MultiSelect = False
        Me.FolderList.Name = "FolderList"
        Me.FolderList.Size = New System.Drawing.Size(300, 181)
        Me.FolderList.SmallImageList = Me.ListImages
        Me.FolderList.TabIndex = 0
        Me.FolderList.UseCompatibleStateImageBehavior = False
        Me.FolderList.View = System.Windows.Forms.View.List
        '
        'ListImages
        '
        Me.ListImages.ColorDepth = System.Windows.Forms.ColorDepth.Depth8Bit
        Me.ListImages.ImageSize = New System.Drawing.Size(16, 16)
        Me.ListImages.TransparentColor = System.Drawing.Color.Transparent
        '
        'SplitPanel
        '
        Me.SplitPanel.Location = New System.Drawing.Point(22, 66)
        Me.SplitPanel.Margin = New System.Windows.Forms.Padding(0, 2, 0, 2)
        Me.SplitPanel.Name = "SplitPanel"
        '
        'SplitPanel.Panel1
        '
        Me.SplitPanel.Panel1.Controls.Add(Me.FolderList)
        '
        'SplitPanel.Panel2
        '
        Me.SplitPanel.Panel2.Controls.Add(Me.PropGrid)
        Me.SplitPanel.Panel2Collapsed = True
        Me.SplitPanel.Size = New System.Drawing.Size(300, 181)
        Me.SplitPanel.SplitterDistance = 175
        Me.SplitPanel.TabIndex = 4
        '
        'PropGrid
        '
        Me.PropGrid.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PropGrid.Location = New System.Drawing.Point(0, 0)
        Me.PropGrid.Name = "PropGrid"
        Me.PropGrid.PropertySort = System.Windows.Forms.PropertySort.Categorized
        Me.PropGrid.Size = New System.Drawing.Size(96, 181)
        Me.PropGrid.TabIndex = 0
        Me.PropGrid.ToolbarVisible = False
        '
        'ListToolstrip
        '
        Me.ListToolstrip.AutoSize = False
        Me.ListToolstrip.BottomBorder = True
        Me.ListToolstrip.Dock = System.Windows.Forms.DockStyle.None
        Me.ListToolstrip.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.ListToolstrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.NewFolderBtn, Me.NewFileBtn, Me.ParentSelectBtn, Me.toolStripSeparator1, Me.InstallExcludeBtn})
        Me.ListToolstrip.Location = New System.Drawing.Point(71, 18)
        Me.ListToolstrip.Name = "ListToolstrip"
        Me.ListToolstrip.Size = New System.Drawing.Size(251, 25)
        Me.ListToolstrip.TabIndex = 3
        Me.ListToolstrip.Text = "toolstrip1"
        '
        'NewFolderBtn
        '
        Me.NewFolderBtn.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.NewFolderBtn.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.NewFolderBtn.Image = Global.ELBEFEN.Dravimex.Hosting.Service.Properties.Resources.new_folder
        Me.NewFolderBtn.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.NewFolderBtn.Name = "NewFolderBtn"
        Me.NewFolderBtn.Size = New System.Drawing.Size(23, 22)
        Me.NewFolderBtn.Text = "toolStripButton1"
        '
        'NewFileBtn
        '
        Me.NewFileBtn.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.NewFileBtn.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.NewFileBtn.Image = Global.ELBEFEN.Dravimex.Hosting.Service.Properties.Resources._new
        Me.NewFileBtn.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.NewFileBtn.Margin = New System.Windows.Forms.Padding(0, 1, 0, 1)
        Me.NewFileBtn.Name = "NewFileBtn"
        Me.NewFileBtn.Size = New System.Drawing.Size(23, 23)
        Me.NewFileBtn.Text = "New Folder"
        '
        'ParentSelectBtn
        '
        Me.ParentSelectBtn.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ParentSelectBtn.Image = Global.ELBEFEN.Dravimex.Hosting.Service.Properties.Resources.folder_up
        Me.ParentSelectBtn.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ParentSelectBtn.Name = "ParentSelectBtn"
        Me.ParentSelectBtn.Size = New System.Drawing.Size(23, 22)
        Me.ParentSelectBtn.Text = "toolStripButton1"
        '
        'toolStripSeparator1
        '
        Me.toolStripSeparator1.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.toolStripSeparator1.Name = "toolStripSeparator1"
        Me.toolStripSeparator1.Size = New System.Drawing.Size(6, 25)
        '
        'InstallExcludeBtn
        '
        Me.InstallExcludeBtn.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.InstallExcludeBtn.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.InstallExcludeBtn.Image = Global.ELBEFEN.Dravimex.Hosting.Service.Properties.Resources.no
        Me.InstallExcludeBtn.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.InstallExcludeBtn.Name = "InstallExcludeBtn"
        Me.InstallExcludeBtn.Size = New System.Drawing.Size(23, 22)
        Me.InstallExcludeBtn.Text = "Exclude From Install"
        '
        'FolderListView
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.Controls.Add(Me.SplitPanel)
        Me.Controls.Add(Me.ListToolstrip)
        Me.Name = "FolderListView"
        Me.Size = New System.Drawing.Size(609, 347)
        Me.SplitPanel.Panel1.ResumeLayout(False)
        Me.SplitPanel.Panel2.ResumeLayout(False)
        Me.SplitPanel.ResumeLayout(False)
        Me.ListToolstrip.ResumeLayout(False)
        Me.ListToolstrip.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Private ListToolstrip As ELBEFEN.Dravimex.Tools.UI.Controls.Toolstrip
    Private WithEvents FolderList As System.Windows.Forms.ListView
    Private NewFileBtn As System.Windows.Forms.ToolStripButton
    Private ListImages As System.Windows.Forms.ImageList
    Private WithEvents InstallExcludeBtn As System.Windows.Forms.ToolStripButton
    Private WithEvents ParentSelectBtn As System.Windows.Forms.ToolStripButton
    Private toolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Private NewFolderBtn As System.Windows.Forms.ToolStripButton
    Private SplitPanel As System.Windows.Forms.SplitContainer
    Private PropGrid As System.Windows.Forms.PropertyGrid

End Class
End Namespace
