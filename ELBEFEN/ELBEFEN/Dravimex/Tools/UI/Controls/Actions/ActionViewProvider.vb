' Holds the top-level action view definitions, plus an optional default action, for an
' ActionViewBuilder to read. Plain actions are wrapped as ActionViewDefinition objects. The
' definitions are copied into a list that callers see as read-only and derived classes can change.
Option Explicit On 
Option Strict On

Imports System.Collections.ObjectModel

Namespace ELBEFEN.Dravimex.Tools.UI.Controls.Actions

    Public Class ActionViewProvider

        Private _actionViewDefns As List(Of IActionViewDefinition)
        Private _readOnlyActionList As ReadOnlyCollection(Of IActionViewDefinition)

        Private _defaultAction As Action

        Public Sub New(ByVal ParamArray actions() As Action)
            ' These overloads set the default action to Nothing.
            Me.New(Nothing, actions)
        End Sub
        Public Sub New(ByVal defaultAction As Action, ByVal actions() As Action)
            Me.New(defaultAction, ActionViewTools.CreateViewDefnList(actions))
        End Sub

        Public Sub New(ByVal ParamArray actionViewDefns() As IActionViewDefinition)
            Me.New(Nothing, actionViewDefns)
        End Sub

        Public Sub New(ByVal defaultAction As Action, ByVal ParamArray actionViewDefns() As IActionViewDefinition)
            ' The array is copied into a new list. The read-only wrapper shares that list, so
            ' changes made through InnerActionViewDefinitionList appear in ActionViewDefinitions.
            Me._actionViewDefns = New List(Of IActionViewDefinition)(actionViewDefns)
            Me._readOnlyActionList = New ReadOnlyCollection(Of IActionViewDefinition)(Me._actionViewDefns)
            Me._defaultAction = defaultAction
        End Sub

        Protected ReadOnly Property InnerActionViewDefinitionList() As List(Of IActionViewDefinition)
            Get
                Return _actionViewDefns
            End Get
        End Property

        Public ReadOnly Property ActionViewDefinitions() As System.Collections.Generic.IList(Of IActionViewDefinition)
            Get
                Return Me._readOnlyActionList
            End Get
        End Property


        Public Overridable ReadOnly Property DefaultAction() As Action
            Get
                Return Me._defaultAction
            End Get
        End Property

    End Class
End Namespace
