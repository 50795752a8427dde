' Sync scope choices: Default is zero, then values 1 through 3.
Namespace Install.Definition
Public Enum SyncOptions
    [Default]
    SyncFilesOnly
    SyncAll
    NoSync
End Enum
End Namespace
