' One install step, run against a host and a folder path.
Namespace Install
Public Interface IInstallAction
    Sub Install(ByVal host As IInstallHost, ByVal folder As String)
End Interface
End Namespace
