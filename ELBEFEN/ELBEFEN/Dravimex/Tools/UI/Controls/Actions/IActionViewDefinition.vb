' Describes one action view entry: it adds a name, description, image and the Action it stands for
' to the configurator members, and holds child definitions, so entries can nest as a tree.
Imports System
Imports ELBEFEN.Dravimex.Tools.UI.Controls
Imports System.Collections.Generic
Imports System.Drawing

Namespace ELBEFEN.Dravimex.Tools.UI.Controls.Actions

    Public Interface IActionViewDefinition
        Inherits IActionViewConfigurator

        ReadOnly Property Name() As String
        ReadOnly Property Description() As String
        ReadOnly Property Image() As Image
        ReadOnly Property Action() As Action
        ReadOnly Property ChildViewDefinitions() As IList(Of IActionViewDefinition)

    End Interface

   
End Namespace
