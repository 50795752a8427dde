' A strategy that, given a view component and the current collection of subjects, decides the
' component's ActionViewState, its display text, description and image, and applies its own
' settings to the component.
Imports System.Drawing

Namespace ELBEFEN.Dravimex.Tools.UI.Controls.Actions

    ' a <i>State</i> mapping strategy for <see cref="Action"/>s 
    Public Interface IActionViewConfigurator
        Function GetViewState(ByVal viewComponent As Object, ByVal subjects As ICollection) As ActionViewState
        Function GetDisplayText(ByVal viewComponent As Object, ByVal subjects As ICollection) As String
        Function GetDisplayDescription(ByVal viewComponent As Object, ByVal subjects As ICollection) As String
        Function GetDisplayImage(ByVal viewComponent As Object, ByVal subjects As ICollection) As Image
        Sub ConfigureViewComponent(ByVal viewComponent As Object, ByVal subjects As ICollection)
    End Interface

End Namespace
