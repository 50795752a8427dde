' Whether a handle can be inherited by child processes: none or inheritable.
Namespace System.IO
    <Serializable()> _
    Public Enum HandleInheritability
        None = 0
        Inheritable = 1
    End Enum
End Namespace
