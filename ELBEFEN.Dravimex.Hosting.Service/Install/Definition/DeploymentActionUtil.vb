Namespace Install.Definition
    Friend Module DeploymentActionUtil

        'If the action for the current item is default, then use the parent action
        Public Function GetFinalAction(ByVal baseAction As DeploymentActions, ByVal parentAction As DeploymentActions) As DeploymentActions
            ' A parent Delete wins over any child action; otherwise Default inherits the parent.
            ' For example, a child set to Install under a Delete parent gives Delete.
            If (parentAction = DeploymentActions.Delete) Then
                Return parentAction
            ElseIf (baseAction = DeploymentActions.Default) Then
                Return parentAction
            Else
                Return baseAction
            End If
        End Function

    End Module
End Namespace
