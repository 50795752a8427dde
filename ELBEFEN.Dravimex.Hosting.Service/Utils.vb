' Shows an exception's message in a modal error box over a form.
Imports System.Windows.Forms

Module Utils
    Public Sub ShowError(ByVal owner As Form, ByVal ex As Exception)
        MessageBox.Show(owner, ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub
End Module
