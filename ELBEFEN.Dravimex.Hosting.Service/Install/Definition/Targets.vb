' Whether an operation applies to files, folders, or both. Files is zero.
Namespace Install.Definition
Public Enum Targets
    Files
    Folders
    FileAndFolders
End Enum
End Namespace
