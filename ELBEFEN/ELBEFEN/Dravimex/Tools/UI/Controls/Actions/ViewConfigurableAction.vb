' Lets actions give their own answers to the view-configuration questions. Because the class
' implements IActionViewConfigurator, ActionViewDefinition forwards state, text, description,
' image and configuration calls to it. Each interface member is private and forwards to an
' overridable protected method, so a derived action overrides only the parts it needs.
Option Explicit On 
Option Strict On

Imports System.Drawing
Imports System.Security.Permissions


Namespace ELBEFEN.Dravimex.Tools.UI.Controls.Actions

    ''' <summary>
    ''' This class represents an interface for carrying out property interaction to enable or disable
    ''' menu items and toolbar buttons based on whether an action can be carried-out on the current selection.
    ''' </summary>
    ''' <remarks></remarks>
    Public MustInherit Class ViewConfigurableAction
        Inherits Action
        Implements IActionViewConfigurator

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Subjects must not be Nothing. ViewItem passes the builder's ActionSubjects, which is an
        ''' empty array rather than Nothing when there are none. Zero subjects give Disabled; any
        ''' other count gives Active.
        ''' </summary>
        Protected Overridable Function GetViewState(ByVal viewComponent As Object, ByVal subjects As System.Collections.ICollection) As ActionViewState
            If subjects.Count = 0 Then
                Return ActionViewState.Disabled
            End If

            Return ActionViewState.Active
        End Function

        Private Function IActionViewConfigurator_GetViewState(ByVal viewComponent As Object, ByVal subjects As System.Collections.ICollection) As ActionViewState Implements IActionViewConfigurator.GetViewState
            Return Me.GetViewState(viewComponent, subjects)
        End Function

        ''' <summary>
        ''' Defaults to Name, so the display text changes with the subject count only where this
        ''' property is overridden.
        ''' </summary>
        Protected Overridable ReadOnly Property PluralSubjectActionName() As String
            Get
                Return Me.Name
            End Get
        End Property

        ''' <summary>
        ''' With three subjects the text is PluralSubjectActionName; with one subject or none it is
        ''' Name.
        ''' </summary>
        Protected Overridable Function GetDisplayText(ByVal viewComponent As Object, ByVal subjects As System.Collections.ICollection) As String
            If subjects.Count > 1 Then
                Return Me.PluralSubjectActionName
            End If
            Return Me.Name
        End Function
        Private Function IActionViewConfigurator_GetDisplayText(ByVal viewComponent As Object, ByVal subjects As System.Collections.ICollection) As String Implements IActionViewConfigurator.GetDisplayText
            Return Me.GetDisplayText(viewComponent, subjects)
        End Function

        Protected Overridable Function GetDisplayDescription(ByVal viewComponent As Object, ByVal subjects As System.Collections.ICollection) As String
            Return Me.Description
        End Function
        Private Function IActionViewConfigurator_GetDisplayDescription(ByVal viewComponent As Object, ByVal subjects As System.Collections.ICollection) As String Implements IActionViewConfigurator.GetDisplayDescription
            Return Me.GetDisplayDescription(viewComponent, subjects)
        End Function

        ''' <summary>
        ''' Returning Nothing lets ActionViewDefinition fall back to the image it took from
        ''' Action.Image.
        ''' </summary>
        Protected Overridable Function GetDisplayImage(ByVal viewComponent As Object, ByVal subjects As System.Collections.ICollection) As System.Drawing.Image
            Return Nothing
        End Function
        Private Function IActionViewConfigurator_GetDisplayImage(ByVal viewComponent As Object, ByVal subjects As System.Collections.ICollection) As Image Implements IActionViewConfigurator.GetDisplayImage
            Return Me.GetDisplayImage(viewComponent, subjects)
        End Function


        ''' <summary>
        ''' Empty by default, so the component is left unchanged unless a derived action overrides
        ''' this.
        ''' </summary>
        Protected Overridable Sub OnConfigureViewComponent(ByVal viewComponent As Object, ByVal subjects As System.Collections.ICollection)
        End Sub
        Private Sub IActionViewConfigurator_ConfigureViewComponent(ByVal viewComponent As Object, ByVal subjects As System.Collections.ICollection) Implements IActionViewConfigurator.ConfigureViewComponent
            Me.OnConfigureViewComponent(viewComponent, subjects)
        End Sub
    End Class
End Namespace
