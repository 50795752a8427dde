Namespace UI
    ''' <summary>
    ''' Asks for the display name and description of a service about to be installed; OK applies
    ''' them.
    ''' </summary>
    Public Class ServiceInstallCustomizationForm
        Inherits Form

        ''' <summary>
        ''' These two boxes hold the whole state of the dialog: the properties read and write their
        ''' Text directly, so values set before showing become the defaults, and the edits are read
        ''' back afterwards.
        ''' </summary>
        Private ReadOnly _displayNameBox As New TextBox()
        Private ReadOnly _descriptionBox As New TextBox()

        Public Sub New()
            Me.Text = "Install Service"
            Me.FormBorderStyle = FormBorderStyle.FixedDialog
            Me.StartPosition = FormStartPosition.CenterParent
            Me.MinimizeBox = False
            Me.MaximizeBox = False
            Me.ShowInTaskbar = False
            ' Every control is placed at fixed pixel bounds in this 400 by 190 area; for example,
            ' the boxes start at x 12 and are 376 wide, leaving 12 pixels on each side.
            Me.ClientSize = New Size(400, 190)

            Dim displayNameLabel As New Label With {.Text = "Display name:", .Location = New Point(12, 15), .AutoSize = True}
            _displayNameBox.SetBounds(12, 33, 376, 20)
            Dim descriptionLabel As New Label With {.Text = "Description:", .Location = New Point(12, 63), .AutoSize = True}
            _descriptionBox.SetBounds(12, 81, 376, 60)
            _descriptionBox.Multiline = True
            ' Because the buttons carry a DialogResult, clicking one closes a modal dialog with
            ' that result without needing any Click handler.
            Dim okButton As New Button With {.Text = "OK", .DialogResult = DialogResult.OK}
            okButton.SetBounds(232, 155, 75, 23)
            Dim cancelButton As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel}
            cancelButton.SetBounds(313, 155, 75, 23)
            Me.Controls.AddRange(New Control() {displayNameLabel, _displayNameBox, descriptionLabel, _descriptionBox, okButton, cancelButton})
            ' Enter acts as OK and Escape as Cancel.
            Me.AcceptButton = okButton
            Me.CancelButton = cancelButton
        End Sub

        Public Property DisplayName() As String
            Get
                Return _displayNameBox.Text
            End Get
            Set(ByVal value As String)
                _displayNameBox.Text = value
            End Set
        End Property

        Public Property Description() As String
            Get
                Return _descriptionBox.Text
            End Get
            Set(ByVal value As String)
                _descriptionBox.Text = value
            End Set
        End Property

        Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
            ' Only an OK close is checked, so Cancel and the close box always pass. A name made
            ' only of spaces counts as empty, and cancelling the close keeps the dialog open for
            ' correction.
            If Me.DialogResult = DialogResult.OK AndAlso String.IsNullOrEmpty(Me.DisplayName.Trim()) Then
                MessageBox.Show(Me, "A display name is required.", "Install Service", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                e.Cancel = True
            End If
            ' The base is called after e.Cancel is set, so FormClosing subscribers see the
            ' refusal.
            MyBase.OnFormClosing(e)
        End Sub

    End Class
End Namespace
