' Include or exclude choice, with Default as the zero value.
Namespace Install.Definition
Public Enum InstallIncludeModes
    [Default]
    Include
    Exclude
End Enum
End Namespace
