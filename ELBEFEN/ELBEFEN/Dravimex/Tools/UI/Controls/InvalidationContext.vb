Namespace ELBEFEN.Dravimex.Tools.UI.Controls

    ''' <summary>
    ''' Passed between transparent controls and their containers when one of them is invalidated
    ''' (see ITransparentControl). Nothing in this assembly reads members of it yet.
    ''' </summary>
    Friend NotInheritable Class InvalidationContext
    End Class

End Namespace
