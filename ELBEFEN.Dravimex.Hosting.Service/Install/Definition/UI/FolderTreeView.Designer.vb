Namespace Install.Definition.UI
Partial Class FolderTreeView
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
        Me.components = New System.ComponentModel.Container()
        Me.Tree = New System.Windows.Forms.TreeView()
        Me.TreeImages = New System.Windows.Forms.ImageList(Me.components)
        Me.FolderToolstrip = New ELBEFEN.Dravimex.Tools.UI.Controls.Toolstrip()
        Me.NewFolderBtn = New System.Windows.Forms.ToolStripButton()
        Me.toolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.InstallExcludeBtn = New System.Windows.Forms.ToolStripButton()
        Me.DeleteFolderBtn = New System.Windows.Forms.ToolStripButton()
        Me.FolderToolstrip.SuspendLayout()
        Me.SuspendLayout()
        '
        'Tree
        '
        Me.Tree.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.Tree.FullRowSelect = True
        Me.Tree.HideSelection = False
        Me.Tree.ImageIndex = 0
        Me.Tree.ImageList = Me.TreeImages
        Me.Tree.Location = New System.Drawing.Point(37, 83)
        Me.Tree.Name = "Tree"
        Me.Tree.SelectedImageIndex = 0
        Me.Tree.ShowRootLines = False
        Me.Tree.Size = New System.Drawing.Size(215, 158)
        Me.Tree.TabIndex = 0
        AddHandler Me.Tree.AfterLabelEdit, AddressOf Me.Tree_AfterLabelEdit
        AddHandler Me.Tree.BeforeCollapse, AddressOf Me.Tree_BeforeCollapse
        AddHandler Me.Tree.AfterSelect, AddressOf Me.Tree_AfterSelect
        '
        'TreeImages
        '
        Me.TreeImages.ColorDepth = System.Windows.Forms.ColorDepth.Depth8Bit
        Me.TreeImages.ImageSize = New System.Drawing.Size(16, 16)
        Me.TreeImages.TransparentColor = System.Drawing.Color.Transparent
        '
        'FolderToolstrip
        '
        Me.FolderToolstrip.AutoSize = False
        Me.FolderToolstrip.BottomBorder = True
        Me.FolderToolstrip.Dock = System.Windows.Forms.DockStyle.None
        Me.FolderToolstrip.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.FolderToolstrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.DeleteFolderBtn, Me.NewFolderBtn, Me.toolStripSeparator1, Me.InstallExcludeBtn})
        Me.FolderToolstrip.Location = New System.Drawing.Point(1, 1)
        Me.FolderToolstrip.Name = "FolderToolstrip"
        Me.FolderToolstrip.Size = New System.Drawing.Size(251, 25)
        Me.FolderToolstrip.TabIndex = 2
        Me.FolderToolstrip.Text = "toolstrip1"
        '
        'NewFolderBtn
        '
        Me.NewFolderBtn.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.NewFolderBtn.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.NewFolderBtn.Image = Global.ELBEFEN.Dravimex.Hosting.Service.Properties.Resources.new_folder
        Me.NewFolderBtn.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.NewFolderBtn.Margin = New System.Windows.Forms.Padding(0, 1, 0, 1)
        Me.NewFolderBtn.Name = "NewFolderBtn"
        Me.NewFolderBtn.Size = New System.Drawing.Size(23, 23)
        Me.NewFolderBtn.Text = "New Folder"
        AddHandler Me.NewFolderBtn.Click, AddressOf Me.NewFolderBtn_Click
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
        AddHandler Me.InstallExcludeBtn.Click, AddressOf Me.InstallExcludeBtn_Click
        '
        'DeleteFolderBtn
        '
        Me.DeleteFolderBtn.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.DeleteFolderBtn.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.DeleteFolderBtn.Image = Global.ELBEFEN.Dravimex.Hosting.Service.Properties.Resources.delete
        Me.DeleteFolderBtn.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.DeleteFolderBtn.Name = "DeleteFolderBtn"
        Me.DeleteFolderBtn.Size = New System.Drawing.Size(23, 22)
        Me.DeleteFolderBtn.Text = "Delete Folder"
        Me.DeleteFolderBtn.Visible = False
        AddHandler Me.DeleteFolderBtn.Click, AddressOf Me.DeleteFolderBtn_Click
        '
        'FolderTreeView
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.Controls.Add(Me.Tree)
        Me.Controls.Add(Me.FolderToolstrip)
        Me.Name = "FolderTreeView"
        Me.Padding = New System.Windows.Forms.Padding(1)
        Me.Size = New System.Drawing.Size(253, 242)
        Me.FolderToolstrip.ResumeLayout(False)
        Me.FolderToolstrip.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Private Tree As System.Windows.Forms.TreeView
    Private TreeImages As System.Windows.Forms.ImageList
    Private FolderToolstrip As ELBEFEN.Dravimex.Tools.UI.Controls.Toolstrip
    Private NewFolderBtn As System.Windows.Forms.ToolStripButton
    Private toolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Private InstallExcludeBtn As System.Windows.Forms.ToolStripButton
    Private DeleteFolderBtn As System.Windows.Forms.ToolStripButton

End Class
End Namespace
