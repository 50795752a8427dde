' Services an install step gets from its host: the container, the current phase number, log
' writing with a message plus arguments, and deletion of files and folders with an attempt count
' and a delay between attempts.
Imports ELBEFEN.Dravimex.Logging

Namespace Install
Public Interface IInstallHost
    ReadOnly Property InstallContainer() As Container.InstallContainer
    ReadOnly Property CurrentPhase() As Integer
    ReadOnly Property Log() As Log
    Sub WriteLogEntry(ByVal message As String, ByVal ParamArray args() As Object)
    Sub WriteLogEntry(ByVal type As LogEntryTypes, ByVal message As String, ByVal ParamArray args() As Object)
    Sub DeleteFile(ByVal filePath As String, ByVal attempts As Integer, ByVal attemptDelay As TimeSpan)
    Sub DeleteFolder(ByVal pathName As String, ByVal attempts As Integer, ByVal attemptDelay As TimeSpan)
End Interface
End Namespace
