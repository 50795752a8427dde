' Install phases numbered 10, 20 and 30, leaving gaps between them.
Namespace Install
Public Enum InstallPhase
    CreateTempEnvironment = 10
    PerformInstall = 20
    FinalizeInstall = 30
End Enum
End Namespace
