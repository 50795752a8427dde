Imports ELBEFEN.Dravimex.Logging
Imports ELBEFEN.Dravimex.Logging.UI

Namespace UI
    ''' <summary>
    ''' A window showing the given logs in the log viewer.
    ''' </summary>
    Public Class LogViewerForm
        Inherits Form

        Private ReadOnly _viewer As LogViewer

        Public Sub New(ByVal logs As LogInfo())
            ' The viewer fills the client area, so the 900 by 600 client size is its starting
            ' size.
            _viewer = New LogViewer()
            _viewer.Dock = DockStyle.Fill
            Me.Controls.Add(_viewer)
            Me.Text = "Logs"
            Me.ClientSize = New Size(900, 600)
            Me.StartPosition = FormStartPosition.CenterParent
            Me.ShowIcon = False
            ' With Nothing the viewer keeps whatever list it starts with.
            If logs IsNot Nothing Then _viewer.Logs = logs
        End Sub

        ''' <summary>
        ''' Exposes the control itself so callers can change what it shows after construction.
        ''' </summary>
        Public ReadOnly Property Viewer() As LogViewer
            Get
                Return _viewer
            End Get
        End Property

    End Class
End Namespace
