Imports System
Imports ELBEFEN.Dravimex.Tools.UI.Controls
Imports System.Collections

Namespace ELBEFEN.Dravimex.Tools.UI.Controls.Actions

    ' provides the active subjects to the actions that need to be invoked 
    Public Interface IActionSubjectProvider

        ''' <summary>
        ''' Consumers read this again whenever ActionSubjectsChanged is raised.
        ''' </summary>
        ReadOnly Property ActionSubjects() As ICollection
        'NOTE: raised when the collection of action context changes
        Event ActionSubjectsChanged As EventHandler

    End Interface

End Namespace
