' Three view states an action component can take: active, disabled or hidden.
Namespace ELBEFEN.Dravimex.Tools.UI.Controls.Actions

    Public Enum ActionViewState As Integer
        Active = 0
        Disabled
        Hidden
    End Enum

End Namespace
