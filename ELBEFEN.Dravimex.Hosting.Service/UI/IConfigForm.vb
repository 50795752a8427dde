' Form contract for toolbar items: application description, service state, a disposable wait
' scope, and error display.
Namespace UI
Public Interface IConfigForm
    ReadOnly Property ApplicationDescription() As RadixApplicationDescription
    ReadOnly Property ServiceStateComponent() As ServiceStateComponent
    Function BeginWait() As IDisposable
    Sub ShowError(ByVal ex As Exception)
End Interface
End Namespace
