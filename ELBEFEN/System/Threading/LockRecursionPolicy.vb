' Whether a lock may be re-entered by the thread holding it.
Namespace System.Threading
    Public Enum LockRecursionPolicy
        NoRecursion = 0
        SupportsRecursion = 1
    End Enum
End Namespace
