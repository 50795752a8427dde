' Internal interfaces pass an InvalidationContext between transparent controls: a control reacts
' to its parent's invalidation, and a container also reacts to a child's.
Namespace ELBEFEN.Dravimex.Tools.UI.Controls

    Friend Interface ITransparentControl
        Sub OnParentInvalidated(ByVal ctx As InvalidationContext)
        Property InvalidationContext() As InvalidationContext
    End Interface
    Friend Interface ITransparentContainer
        Inherits ITransparentControl

        Sub OnChildInvalidated(ByVal ctx As InvalidationContext)
    End Interface

End Namespace
