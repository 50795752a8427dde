' A named file-system item that links upward through its Parent.
Namespace Install.FileSys
Public Interface IFileSysItem
    ReadOnly Property Name() As String
    ReadOnly Property Parent() As IFileSysItem
End Interface
End Namespace
