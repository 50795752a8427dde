Namespace ELBEFEN.Dravimex.Tools.UI.Controls

    ' "listview" extenders
    Public Interface IEnhancedListView

        ' exposes the listview control
        ReadOnly Property ListView() As System.Windows.Forms.ListView

    End Interface

End Namespace
