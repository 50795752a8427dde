' Converts a list of actions into an array holding one ActionViewDefinition per action, in the
' same order, for the group and provider constructors.
Option Explicit On 
Option Strict On
Imports System.Collections.Generic

Namespace ELBEFEN.Dravimex.Tools.UI.Controls.Actions
    Friend Module ActionViewTools

        Public Function CreateViewDefnList(ByVal actions As IList(Of Action)) As IActionViewDefinition()
            ' A Nothing list yields an empty array. An empty list does too, since the upper bound
            ' is then -1.
            If actions Is Nothing Then
                Return New IActionViewDefinition() {}
            End If

            Dim actionViewDefns(actions.Count - 1) As IActionViewDefinition
            For indexer As Int32 = 0 To actions.Count - 1
                actionViewDefns(indexer) = New ActionViewDefinition(actions(indexer))
            Next
            Return actionViewDefns
        End Function

    End Module
End Namespace
