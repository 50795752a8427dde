' Wraps a single Action as a view definition that has no children. Each display and state query is
' forwarded to the action when it implements IActionViewConfigurator. Otherwise the query falls
' back to the action's Name and Description, the image captured at construction, or the Active
' state. Interface calls route through overridable Friend methods, so derived definitions can
' change any answer and DefaultActionViewGroup can call them directly.
Option Explicit On 
Option Strict On

Namespace ELBEFEN.Dravimex.Tools.UI.Controls.Actions

    Public Class ActionViewDefinition
        Implements IActionViewDefinition, IActionViewConfigurator

        Private _action As Action
        Private _actionImage As System.Drawing.Image

        ''' <summary>
        ''' The action must not be Nothing, since its Image is read here. That image is kept and
        ''' reused instead of being read again on each call.
        ''' </summary>
        Public Sub New(ByVal action As Action)
            Me._action = action
            Me._actionImage = Me._action.Image
        End Sub

        Public ReadOnly Property Name() As String Implements IActionViewDefinition.Name
            Get
                Return Me.Action.Name
            End Get
        End Property

        Public ReadOnly Property Description() As String Implements IActionViewDefinition.Description
            Get
                Return Me.Action.Description
            End Get
        End Property

        Public ReadOnly Property Image() As System.Drawing.Image Implements IActionViewDefinition.Image
            Get
                Return Me._actionImage
            End Get
        End Property

        ''' <summary>
        ''' Always a new empty array, so a plain definition never produces child items.
        ''' </summary>
        Private ReadOnly Property ChildViewDefinitions() As System.Collections.Generic.IList(Of IActionViewDefinition) Implements IActionViewDefinition.ChildViewDefinitions
            Get
                Return New IActionViewDefinition() {}
            End Get
        End Property

        Public ReadOnly Property Action() As Action Implements IActionViewDefinition.Action
            Get
                Return Me._action
            End Get
        End Property

        ''' <summary>
        ''' Actions that are not configurators always show as Active; whether they support the
        ''' current subjects is checked separately by ViewItem.GetViewState.
        ''' </summary>
        Protected Friend Overridable Function GetViewState(ByVal viewComponent As Object, ByVal subjects As System.Collections.ICollection) As ActionViewState
            If TypeOf Me.Action Is IActionViewConfigurator Then
                Return CType(Me.Action, IActionViewConfigurator).GetViewState(viewComponent, subjects)
            End If
            Return ActionViewState.Active
        End Function

        ''' <summary>
        ''' Without a configurator the text is the action's Name, regardless of the component or the
        ''' subjects.
        ''' </summary>
        Protected Friend Overridable Function GetDisplayText(ByVal viewComponent As Object, ByVal subjects As System.Collections.ICollection) As String
            If TypeOf Me.Action Is IActionViewConfigurator Then
                Return CType(Me.Action, IActionViewConfigurator).GetDisplayText(viewComponent, subjects)
            Else
                Return Me.Name
            End If
        End Function

        ''' <summary>
        ''' Without a configurator the description is the action's Description, regardless of the
        ''' component or the subjects.
        ''' </summary>
        Protected Friend Overridable Function GetDisplayDescription(ByVal viewComponent As Object, ByVal subjects As System.Collections.ICollection) As String
            If TypeOf Me.Action Is IActionViewConfigurator Then
                Return CType(Me.Action, IActionViewConfigurator).GetDisplayDescription(viewComponent, subjects)
            Else
                Return Me.Description
            End If
        End Function

        ''' <summary>
        ''' A configurator that returns Nothing does not blank the image. ViewConfigurableAction
        ''' returns Nothing by default, so such actions still show the image captured from
        ''' Action.Image.
        ''' </summary>
        Protected Friend Overridable Function GetDisplayImage(ByVal viewComponent As Object, ByVal subjects As System.Collections.ICollection) As System.Drawing.Image
            If TypeOf Me.Action Is IActionViewConfigurator Then
                Dim actionConfig As IActionViewConfigurator = CType(Me.Action, IActionViewConfigurator)
                Dim image As System.Drawing.Image = actionConfig.GetDisplayImage(viewComponent, subjects)
                If image IsNot Nothing Then
                    Return image
                End If
            End If
            Return Me.Image
        End Function

        ''' <summary>
        ''' Actions that are not configurators leave the component unchanged.
        ''' </summary>
        Protected Friend Overridable Sub OnConfigureViewComponent(ByVal viewComponent As Object, ByVal subjects As System.Collections.ICollection)
            If TypeOf Me.Action Is IActionViewConfigurator Then
                CType(Me.Action, IActionViewConfigurator).ConfigureViewComponent(viewComponent, subjects)
            End If
        End Sub

        ''' <summary>
        ''' The explicit implementations keep the interface members private and forward to the
        ''' overridable methods, so overrides in derived classes also apply when the members are
        ''' called through the interface.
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
