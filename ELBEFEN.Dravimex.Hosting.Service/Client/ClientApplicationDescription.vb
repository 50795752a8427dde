Namespace Client
''' <summary>
''' Describes the client runtime of a hosted application, from what the application's own
''' description says about its client.
''' </summary>
Friend Class ClientApplicationDescription

    Private _appDescr As RadixApplicationDescription

    Public Sub New(ByVal appDescr As RadixApplicationDescription)
        _appDescr = appDescr
    End Sub

    Public ReadOnly Property ApplicationName() As String
        Get
            Return RadixApplicationDescription.GetApplicationDescriptionText(_appDescr)
        End Get
    End Property

    Public ReadOnly Property ClientRuntimeSupported() As Boolean
        Get
            Return _appDescr.ClientRuntimeSupported
        End Get
    End Property

    ''' <summary>
    ''' The client's runtime and initialization types, as "/runtime:" and "/inittype:" arguments.
    ''' The application's description throws here when it has no client runtime.
    ''' </summary>
    Public Function BuildStartupArgList() As String()
        Dim cmdLine As New CommandLineBuilder
        If Not String.IsNullOrEmpty(_appDescr.ClientRuntimeTypeName) Then cmdLine.SetArgument("/runtime:", _appDescr.ClientRuntimeTypeName)
        If Not String.IsNullOrEmpty(_appDescr.ClientInitializationTypeName) Then cmdLine.SetArgument("/inittype:", _appDescr.ClientInitializationTypeName)
        Return cmdLine.ToArray
    End Function

    Public ReadOnly Property RuntimeTypeName() As String
        Get
            Return _appDescr.ClientRuntimeTypeName
        End Get
    End Property

End Class
End Namespace
