Namespace ELBEFEN.Dravimex.Tools.UI.Controls
    Partial Class EnhancedListView(Of TItem, TKey, TController As ListViewController(Of TItem, TKey))
        Inherits System.Windows.Forms.UserControl

        Private List As DoubleBufferedListView

        Private Sub InitializeComponent()
            Me.List = New DoubleBufferedListView()
            Me.SuspendLayout()
            ' 
            ' List
            ' 
            Me.List.BorderStyle = System.Windows.Forms.BorderStyle.None
            Me.List.Dock = System.Windows.Forms.DockStyle.Fill
            Me.List.FullRowSelect = True
            Me.List.HideSelection = False
            Me.List.Location = New System.Drawing.Point(0, 0)
            Me.List.Name = "List"
            Me.List.Size = New System.Drawing.Size(650, 255)
            Me.List.TabIndex = 0
            Me.List.UseCompatibleStateImageBehavior = False
            Me.List.View = System.Windows.Forms.View.Details
            ' 
            ' EnhancedListView
            ' 
            Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0F, 13.0F)
            Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
            Me.Controls.Add(Me.List)
            Me.Size = New System.Drawing.Size(650, 255)
            Me.ResumeLayout(False)

        End Sub
    End Class
End Namespace
