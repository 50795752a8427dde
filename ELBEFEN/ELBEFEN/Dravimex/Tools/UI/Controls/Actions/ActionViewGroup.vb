' Provides three kinds of view definition that carry child definitions. ActionViewGroup is a
' container with its own name, description and image but no action, so it reports Active and never
' runs anything itself. SubActionViewGroup is the same container, built only through the
' constructors that take a name. DefaultActionViewGroup pairs one ActionViewDefinition, which
' supplies its name, image, state and action, with a list of child definitions, so a view item for
' it behaves like the default action while still offering the children. Actions passed to any
' constructor are wrapped one by one through ActionViewTools.CreateViewDefnList.
Option Explicit On 
Option Strict On

Imports System.Collections.Generic
Imports System.Security.Permissions

Namespace ELBEFEN.Dravimex.Tools.UI.Controls.Actions

    Public Class ActionViewGroup
        Implements IActionViewDefinition, IActionViewConfigurator

        Private _name As String
        Private _description As String
        Private _image As System.Drawing.Image

        ''' <summary>
        ''' The children in display order; an array passed to a constructor is stored here directly,
        ''' not copied.
        ''' </summary>
        Private _childDefns As IList(Of IActionViewDefinition)

        ''' <summary>
        ''' The nameless overloads pass Nothing for name, description and image, so interface calls
        ''' to GetDisplayText on these groups return Nothing.
        ''' </summary>
        Public Sub New(ByVal ParamArray actions() As Action)
            Me.New(Nothing, Nothing, Nothing, actions)
        End Sub

        ''' <summary>
        ''' Definitions are used as given, so nested groups can be passed in to build deeper trees.
        ''' </summary>
        Public Sub New(ByVal ParamArray actionViewItems() As IActionViewDefinition)
            Me.New(Nothing, Nothing, Nothing, actionViewItems)
        End Sub

        ''' <summary>
        ''' Each action becomes its own ActionViewDefinition, in the given order.
        ''' </summary>
        Public Sub New(ByVal name As String, ByVal description As String, ByVal image As System.Drawing.Image, ByVal ParamArray actions() As Action)
            Me.New(name, description, image, ActionViewTools.CreateViewDefnList(actions))
        End Sub

        Public Sub New(ByVal name As String, ByVal description As String, ByVal image As System.Drawing.Image, ByVal ParamArray actionViewItems() As IActionViewDefinition)
            Me._name = name
            Me._description = description
            Me._image = image
            Me._childDefns = actionViewItems
        End Sub

#Region "Properties"

        Public ReadOnly Property Name() As String Implements IActionViewDefinition.Name
            Get
                Return Me._name
            End Get
        End Property

        Public ReadOnly Property Description() As String Implements IActionViewDefinition.Description
            Get
                Return Me._description
            End Get
        End Property

        Public ReadOnly Property Image() As System.Drawing.Image Implements IActionViewDefinition.Image
            Get
                Return Me._image
            End Get
        End Property

        ''' <summary>
        ''' Returns the stored list itself; an array passed to the constructor comes back as that
        ''' same array.
        ''' </summary>
        Public ReadOnly Property ChildViewDefinitions() As System.Collections.Generic.IList(Of IActionViewDefinition) Implements IActionViewDefinition.ChildViewDefinitions
            Get
                Return Me._childDefns
            End Get
        End Property

        ''' <summary>
        ''' A group has no action to check, so it is Active by default; derived groups can override
        ''' this to disable themselves.
        ''' </summary>
        Protected Overridable Function GetViewState(ByVal viewComponent As Object, ByVal subjects As System.Collections.ICollection) As ActionViewState
            Return ActionViewState.Active
        End Function
        ''' <summary>
        ''' An empty hook: groups leave their view component unchanged unless a derived class
        ''' overrides this.
        ''' </summary>
        Protected Overridable Sub OnConfigureViewComponent(ByVal viewComponent As Object, ByVal subjects As System.Collections.ICollection)

        End Sub

        Private Function IActionViewConfigurator_GetViewState(ByVal viewComponent As Object, ByVal subjects As System.Collections.ICollection) As ActionViewState Implements IActionViewConfigurator.GetViewState
            Return Me.GetViewState(viewComponent, subjects)
        End Function
        ''' <summary>
        ''' Text, description and image come from the fields and ignore the component and the
        ''' subjects. ActionViewDefinition, by contrast, can ask its action.
        ''' </summary>
        Private Function IActionViewConfigurator_GetDisplayText(ByVal viewComponent As Object, ByVal subjects As System.Collections.ICollection) As String Implements IActionViewConfigurator.GetDisplayText
            Return Me.Name
        End Function
        Private Function IActionViewConfigurator_GetDisplayDescription(ByVal viewComponent As Object, ByVal subjects As System.Collections.ICollection) As String Implements IActionViewConfigurator.GetDisplayDescription
            Return Me.Description
        End Function
        Private Function IActionViewConfigurator_GetDisplayImage(ByVal viewComponent As Object, ByVal subjects As System.Collections.ICollection) As System.Drawing.Image Implements IActionViewConfigurator.GetDisplayImage
            Return Me.Image
        End Function
        Private Sub IActionViewConfigurator_ConfigureViewComponent(ByVal viewComponent As Object, ByVal subjects As System.Collections.ICollection) Implements IActionViewConfigurator.ConfigureViewComponent
            Me.OnConfigureViewComponent(viewComponent, subjects)
        End Sub

#End Region

#Region "Exclicitly implemented interfaces"

        ''' <summary>
        ''' Returning Nothing makes ViewItem.IsActionSupported False. A view item for a group
        ''' therefore skips the support check in GetViewState, and PerformAction on it returns
        ''' False.
        ''' </summary>
        Private ReadOnly Property IActionViewDefinition_Action() As Action Implements IActionViewDefinition.Action
            Get
                Return Nothing
            End Get
        End Property

#End Region


    End Class

    ''' <summary>
    ''' Adds no behavior; only the constructors that take a name, description and image are
    ''' available.
    ''' </summary>
    Public Class SubActionViewGroup
        Inherits ActionViewGroup

        Public Sub New(ByVal name As String, ByVal description As String, ByVal image As System.Drawing.Image, ByVal ParamArray actions() As Action)
            MyBase.New(name, description, image, actions)
        End Sub
        Public Sub New(ByVal name As String, ByVal description As String, ByVal image As System.Drawing.Image, ByVal ParamArray actionViewItems() As IActionViewDefinition)
            MyBase.New(name, description, image, actionViewItems)
        End Sub
    End Class

    ''' <summary>
    ''' Takes its identity, state and action from the default definition, and its children from a
    ''' separate list.
    ''' </summary>
    Public Class DefaultActionViewGroup
        Implements IActionViewDefinition, IActionViewConfigurator

        ''' <summary>
        ''' Must not be Nothing, since every member except ChildViewDefinitions reads through it.
        ''' </summary>
        Private _defaultActionViewItem As ActionViewDefinition

        Private _childActions As IList(Of IActionViewDefinition)

        Public Sub New(ByVal defaultAction As Action, ByVal childActions As IList(Of Action))
            ' Wraps the default action in a new ActionViewDefinition and converts the child
            ' actions into an array; a Nothing child list gives an empty array.
            Me.New(New ActionViewDefinition(defaultAction), ActionViewTools.CreateViewDefnList(childActions))
        End Sub

        Public Sub New(ByVal defaultActionViewItem As ActionViewDefinition, ByVal childActionViewItems As IList(Of IActionViewDefinition))
            Me._defaultActionViewItem = defaultActionViewItem
            Me._childActions = childActionViewItems
        End Sub


        Public ReadOnly Property DefaultActionViewItem() As ActionViewDefinition
            Get
                Return Me._defaultActionViewItem
            End Get
        End Property

        Public ReadOnly Property DefaultAction() As Action
            Get
                Return Me._defaultActionViewItem.Action
            End Get
        End Property


        ''' <summary>
        ''' Name, Description and Image are reachable only through IActionViewDefinition, and they
        ''' mirror the default definition.
        ''' </summary>
        Private ReadOnly Property Name() As String Implements IActionViewDefinition.Name
            Get
                Return Me._defaultActionViewItem.Name
            End Get
        End Property

        Private ReadOnly Property Description() As String Implements IActionViewDefinition.Description
            Get
                Return Me._defaultActionViewItem.Description
            End Get
        End Property

        Private ReadOnly Property Image() As System.Drawing.Image Implements IActionViewDefinition.Image
            Get
                Return Me._defaultActionViewItem.Image
            End Get
        End Property

        Public ReadOnly Property ChildViewDefinitions() As System.Collections.Generic.IList(Of IActionViewDefinition) Implements IActionViewDefinition.ChildViewDefinitions
            Get
                Return Me._childActions
            End Get
        End Property

        ''' <summary>
        ''' Exposing the default action here makes ViewItem check support against it and run it when
        ''' the item is performed.
        ''' </summary>
        Public ReadOnly Property Action() As Action Implements IActionViewDefinition.Action
            Get
                Return Me._defaultActionViewItem.Action
            End Get
        End Property

        ''' <summary>
        ''' Each query is forwarded to the default definition's Friend methods, so the group shows
        ''' exactly as the default action would, including any IActionViewConfigurator answers from
        ''' that action.
        ''' </summary>
        Protected Friend Overridable Function GetViewState(ByVal viewComponent As Object, ByVal subjects As System.Collections.ICollection) As ActionViewState
            Return Me._defaultActionViewItem.GetViewState(viewComponent, subjects)
        End Function

        Protected Friend Overridable Function GetDisplayText(ByVal viewComponent As Object, ByVal subjects As System.Collections.ICollection) As String
            Return Me._defaultActionViewItem.GetDisplayText(viewComponent, subjects)
        End Function

        Protected Friend Overridable Function GetDisplayDescription(ByVal viewComponent As Object, ByVal subjects As System.Collections.ICollection) As String
            Return Me._defaultActionViewItem.GetDisplayDescription(viewComponent, subjects)
        End Function

        Protected Friend Overridable Function GetDisplayImage(ByVal viewComponent As Object, ByVal subjects As System.Collections.ICollection) As System.Drawing.Image
            Return Me._defaultActionViewItem.GetDisplayImage(viewComponent, subjects)
        End Function

        Protected Friend Overridable Sub OnConfigureViewComponent(ByVal viewComponent As Object, ByVal subjects As System.Collections.ICollection)
            Me._defaultActionViewItem.OnConfigureViewComponent(viewComponent, subjects)
        End Sub
        ''' <summary>
        ''' Interface calls go through the overridable methods, so derived groups can change the
        ''' answers.
        ''' </summary>
        Private Function IActionViewConfigurator_GetViewState(ByVal viewComponent As Object, ByVal subjects As System.Collections.ICollection) As ActionViewState Implements IActionViewConfigurator.GetViewState
            Return Me.GetViewState(viewComponent, subjects)
        End Function

        Private Function IActionViewConfigurator_GetDisplayText(ByVal viewComponent As Object, ByVal subjects As System.Collections.ICollection) As String Implements IActionViewConfigurator.GetDisplayText
            Return Me.GetDisplayText(viewComponent, subjects)
        End Function

        Private Function IActionViewConfigurator_GetDisplayDescription(ByVal viewComponent As Object, ByVal subjects As System.Collections.ICollection) As String Implements IActionViewConfigurator.GetDisplayDescription
            Return Me.GetDisplayDescription(viewComponent, subjects)
        End Function

        Private Function IActionViewConfigurator_GetDisplayImage(ByVal viewComponent As Object, ByVal subjects As System.Collections.ICollection) As System.Drawing.Image Implements IActionViewConfigurator.GetDisplayImage
            Return Me.GetDisplayImage(viewComponent, subjects)
        End Function

        Private Sub IActionViewConfigurator_ConfigureViewComponent(ByVal viewComponent As Object, ByVal subjects As System.Collections.ICollection) Implements IActionViewConfigurator.ConfigureViewComponent
            Me.OnConfigureViewComponent(viewComponent, subjects)
        End Sub

    End Class

End Namespace
