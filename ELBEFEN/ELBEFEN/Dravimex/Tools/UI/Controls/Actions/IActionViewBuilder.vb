Imports System.Collections

Namespace ELBEFEN.Dravimex.Tools.UI.Controls.Actions

    ' creates view components given an extender context ( <see cref="IEnhancedListView"/> )
    Public Interface IActionViewBuilder

        ''' <summary>
        ''' The host is typed Object, so no control type is enforced here.
        ''' </summary>
        Property ViewHost() As Object
        Property ActionViewProvider() As Actions.ActionViewProvider
        Property ActionSubjects() As ICollection 'NOTE: the elements in this collection are objects for which actions are queried
        ''' <summary>
        ''' Subjects can be set directly or supplied through a provider.
        ''' </summary>
        Property ActionSubjectProvider() As IActionSubjectProvider


    End Interface

End Namespace
