Namespace Install.Definition.UI
    Partial Class InstallDefinitionView
        Inherits System.Windows.Forms.UserControl

        'UserControl overrides dispose to clean up the component list.
        Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then
                If Not (components Is Nothing) Then
                    components.Dispose()
                End If
            End If
            MyBase.Dispose(disposing)
        End Sub

        'Required by the Windows Form Designer
        Private components As System.ComponentModel.IContainer

        Private splitContainer1 As System.Windows.Forms.SplitContainer
        Private SourceListView As SourceListControl
        Private splitContainer2 As System.Windows.Forms.SplitContainer
        Private FolderTree As FolderTreeView
        Private FolderListView As FolderListView

        'NOTE: The following procedure is required by the Windows Form Designer
        'It can be modified using the Windows Form Designer.  
        'Do not modify it using the code editor.
        Private Sub InitializeComponent()
            Me.splitContainer1 = New System.Windows.Forms.SplitContainer
            Me.splitContainer2 = New System.Windows.Forms.SplitContainer
            Me.FolderTree = New FolderTreeView
            Me.FolderListView = New FolderListView
            Me.SourceListView = New SourceListControl
            Me.splitContainer1.Panel1.SuspendLayout()
            Me.splitContainer1.Panel2.SuspendLayout()
            Me.splitContainer1.SuspendLayout()
            Me.splitContainer2.Panel1.SuspendLayout()
            Me.splitContainer2.Panel2.SuspendLayout()
            Me.splitContainer2.SuspendLayout()
            Me.SuspendLayout()
            '
            'splitContainer1
            '
            Me.splitContainer1.Dock = System.Windows.Forms.DockStyle.Fill
            Me.splitContainer1.Location = New System.Drawing.Point(0, 0)
            Me.splitContainer1.Margin = New System.Windows.Forms.Padding(2)
            Me.splitContainer1.Name = "splitContainer1"
            Me.splitContainer1.Orientation = System.Windows.Forms.Orientation.Horizontal
            '
            'splitContainer1.Panel1
            '
            Me.splitContainer1.Panel1.Controls.Add(Me.splitContainer2)
            '
            'splitContainer1.Panel2
            '
            Me.splitContainer1.Panel2.Controls.Add(Me.SourceListView)
            Me.splitContainer1.Size = New System.Drawing.Size(666, 500)
            Me.splitContainer1.SplitterDistance = 325
            Me.splitContainer1.TabIndex = 0
            '
            'splitContainer2
            '
            Me.splitContainer2.Dock = System.Windows.Forms.DockStyle.Fill
            Me.splitContainer2.Location = New System.Drawing.Point(0, 0)
            Me.splitContainer2.Margin = New System.Windows.Forms.Padding(2)
            Me.splitContainer2.Name = "splitContainer2"
            '
            'splitContainer2.Panel1
            '
            Me.splitContainer2.Panel1.Controls.Add(Me.FolderTree)
            '
            'splitContainer2.Panel2
            '
            Me.splitContainer2.Panel2.Controls.Add(Me.FolderListView)
            Me.splitContainer2.Size = New System.Drawing.Size(666, 325)
            Me.splitContainer2.SplitterDistance = 222
            Me.splitContainer2.TabIndex = 0
            '
            'FolderTree
            '
            Me.FolderTree.BackColor = System.Drawing.Color.White
            Me.FolderTree.Dock = System.Windows.Forms.DockStyle.Fill
            Me.FolderTree.Location = New System.Drawing.Point(0, 0)
            Me.FolderTree.Margin = New System.Windows.Forms.Padding(2)
            Me.FolderTree.Name = "FolderTree"
            Me.FolderTree.Padding = New System.Windows.Forms.Padding(1)
            Me.FolderTree.Size = New System.Drawing.Size(222, 325)
            Me.FolderTree.TabIndex = 0
            '
            'FolderListView
            '
            Me.FolderListView.BackColor = System.Drawing.Color.White
            Me.FolderListView.Dock = System.Windows.Forms.DockStyle.Fill
            Me.FolderListView.FolderView = Me.FolderTree
            Me.FolderListView.Location = New System.Drawing.Point(0, 0)
            Me.FolderListView.Margin = New System.Windows.Forms.Padding(2)
            Me.FolderListView.Name = "FolderListView"
            Me.FolderListView.Size = New System.Drawing.Size(440, 325)
            Me.FolderListView.TabIndex = 0
            '
            'SourceListView
            '
            Me.SourceListView.BackColor = System.Drawing.Color.White
            Me.SourceListView.Dock = System.Windows.Forms.DockStyle.Fill
            Me.SourceListView.Location = New System.Drawing.Point(0, 0)
            Me.SourceListView.Margin = New System.Windows.Forms.Padding(2)
            Me.SourceListView.Name = "SourceListView"
            Me.SourceListView.Size = New System.Drawing.Size(666, 171)
            Me.SourceListView.TabIndex = 0
            '
            'InstallDefinitionView
            '
            Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
            Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
            Me.Controls.Add(Me.splitContainer1)
            Me.Name = "InstallDefinitionView"
            Me.Size = New System.Drawing.Size(666, 500)
            Me.splitContainer1.Panel1.ResumeLayout(False)
            Me.splitContainer1.Panel2.ResumeLayout(False)
            Me.splitContainer1.ResumeLayout(False)
            Me.splitContainer2.Panel1.ResumeLayout(False)
            Me.splitContainer2.Panel2.ResumeLayout(False)
            Me.splitContainer2.ResumeLayout(False)
            Me.ResumeLayout(False)

        End Sub

    End Class
End Namespace
