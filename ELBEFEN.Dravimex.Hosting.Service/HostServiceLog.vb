''' <summary>
''' The host's own log: service start and stop, hosted application events, support mail and
''' errors of the run modes. Its folder and size come from the settings "Host Service Log.Log
''' Folder" and "Host Service Log.Max Size", else the log defaults.
''' </summary>
Friend Class HostServiceLog
    Inherits ELBEFEN.Dravimex.Logging.Log

    Private Shared _instance As HostServiceLog
    Private Shared ReadOnly _lock As New Object

    ''' <summary>
    ''' One instance per AppDomain, made on first use.
    ''' </summary>
    Public Shared ReadOnly Property Instance() As HostServiceLog
        Get
            If _instance Is Nothing Then
                SyncLock _lock
                    If _instance Is Nothing Then _instance = New HostServiceLog
                End SyncLock
            End If
            Return _instance
        End Get
    End Property

    Private Sub New()
        MyBase.New("Host Service Log")
    End Sub

End Class
