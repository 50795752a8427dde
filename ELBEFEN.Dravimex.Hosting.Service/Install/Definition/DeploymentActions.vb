' Delete is pinned to 2, so Install is 3 and OverwriteOnly is 4.
Namespace Install.Definition
Public Enum DeploymentActions
    [Default]
    NoReplace
    Delete = 2
    Install
    OverwriteOnly
End Enum
End Namespace
