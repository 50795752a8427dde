Imports ELBEFEN.Dravimex.Hosting.Service.AppHost
Imports ELBEFEN.Dravimex.Hosting.Service.Client

Namespace Global.ELBEFEN.Dravimex.Hosting.UI
''' <summary>
''' Client runtime: runs the application's client in this domain until its initialization thread
''' ends. The host passes "/host:tcp://..." to reach a running service, or nothing for a
''' development session.
''' </summary>
Friend Module Program

    Public Sub RunFromMain(ByVal appDescr As ClientApplicationDescription, ByVal args As String())
        If Not appDescr.ClientRuntimeSupported Then
            Throw New NotSupportedException(String.Format("Application '{0}' has no client runtime.", appDescr.ApplicationName))
        End If
        Dim cmdLine As New ELBEFEN.Dravimex.Hosting.Service.CommandLineBuilder(appDescr.BuildStartupArgList)
        cmdLine.AddRange(args)
        Dim runtime As IAppService = CType(Activator.CreateInstance(Type.GetType(appDescr.RuntimeTypeName, True)), IAppService)
        runtime.Run(cmdLine.ToArray, Nothing)
        runtime.WaitForInitializationThreadEnd()
    End Sub

End Module
End Namespace
