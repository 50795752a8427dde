Namespace AppHost
''' <summary>
''' Acts as a "Wormhole" between this application and the hosted Dravimex runtime,
''' allowing the host to communicate with the runtime, and vice versa.
''' </summary>
Friend Class AppHostMessenger
    Inherits MarshalByRefObject

#Region " Static Members "
    ''' <summary>
    ''' Key for the instance in the domain's data slots. GetAppHostMessenger and SetAppHostMessenger
    ''' both use it, so it has to stay the same for both.
    ''' </summary>
    Private Const AppHostMessengerInstance_AppDomainDataName As String = "_AppHostMessengerInst"
#End Region

    Private _appDescr As RadixApplicationDescription
    Private _appHost As ApplicationHost
    Private _appService As IAppService
    Private _dbSyncMode As Boolean

    ' Used for creating an initial instance, when only app description is known (host proc)
    Public Shared Sub Initialize(ByVal appDescr As RadixApplicationDescription)
        ' Normal startup: "/dbsync" is never added to the runtime arguments.
        Initialize(appDescr, False)
    End Sub
    ' Used for creating an initial instance, when only app description is known (host proc)
    Public Shared Sub Initialize(ByVal appDescr As RadixApplicationDescription, ByVal dbSyncMode As Boolean)
        ' Replaces any instance already stored for the current domain.
        SetAppHostMessenger(AppDomain.CurrentDomain, New AppHostMessenger(appDescr, dbSyncMode))
    End Sub

    ' Retrieves the instance set for the given domain, which may be a different domain
    ' than the current one, to facilitate initialization within the hosted runtime domain.
    Friend Shared Function GetAppHostMessenger(ByVal domain As AppDomain) As AppHostMessenger
        ' TryCast gives Nothing when no instance was stored or the slot holds another type, so
        ' callers must check for Nothing.
        Return TryCast(domain.GetData(AppHostMessengerInstance_AppDomainDataName), AppHostMessenger)
    End Function

    ' Sets the instance for the given domain - may be called from old or new domain when setting up.
    Friend Shared Sub SetAppHostMessenger(ByVal domain As AppDomain, ByVal value As AppHostMessenger)
        domain.SetData(AppHostMessengerInstance_AppDomainDataName, value)
    End Sub

    ''' <summary>
    ''' Instances come only from Initialize. An ApplicationHost must already be registered for the
    ''' current domain, or this throws before any runtime events are bound.
    ''' </summary>
    Private Sub New(ByVal appDescr As RadixApplicationDescription, ByVal dbSyncMode As Boolean)
        _appDescr = appDescr
        _dbSyncMode = dbSyncMode
        _appHost = ApplicationHost.GetApplicationHost(AppDomain.CurrentDomain)
        If _appHost Is Nothing Then Throw New ApplicationException("Application host instance not specified.")
        ' Create an appservice instantiator for this appdescr - abstractly describes the runtime.
        _appService = _appDescr.CreateAppServiceInstantiator
        ' Bind to app service events
        AddHandler _appService.MainInitiating, AddressOf AppService_MainInitiating
        AddHandler _appService.InitializationThreadExiting, AddressOf AppService_InitializationThreadExiting
        AddHandler _appService.InitializationThreadExit, AddressOf AppService_InitializationThreadExit
        AddHandler _appService.InitializationThreadException, AddressOf AppService_InitializationThreadException
        AddHandler _appService.ApplicationRestartRequest, AddressOf AppService_ApplicationRestartRequest
        AddHandler _appService.ShutdownInitiated, AddressOf AppService_ShutdownInitiated
    End Sub

#Region " AppService message passing "
    ''' <summary>
    ''' Each handler passes the runtime event on unchanged to the host that was found at
    ''' construction.
    ''' </summary>
    Private Sub AppService_MainInitiating(ByVal sender As Object, ByVal e As System.EventArgs)
        _appHost.OnMainInitiating(e)
    End Sub

    Private Sub AppService_InitializationThreadException(ByVal sender As Object, ByVal e As System.Threading.ThreadExceptionEventArgs)
        _appHost.OnInitializationThreadException(e)
    End Sub

    Private Sub AppService_InitializationThreadExiting(ByVal sender As Object, ByVal e As EventArgs)
        _appHost.OnInitializationThreadExiting(e)
    End Sub

    Private Sub AppService_InitializationThreadExit(ByVal sender As Object, ByVal e As System.EventArgs)
        _appHost.InternalOnInitializationThreadExit(e)
    End Sub

    Private Sub AppService_ApplicationRestartRequest(ByVal sender As Object, ByVal e As EventArgs)
        _appHost.OnApplicationRestartRequest(e)
    End Sub

    Private Sub AppService_ShutdownInitiated(ByVal sender As Object, ByVal e As EventArgs)
        _appHost.OnShutdownInitiated(e)
    End Sub
#End Region

    Public Sub Start(ByVal args As String())
        _appService.Run(BuildStartupArgList(args), Nothing)
    End Sub

    Private Function BuildStartupArgList(ByVal additionalArgs As String()) As String()
        ' The description's arguments come first, then the caller's, then "/dbsync" in DB sync
        ' mode.
        Dim cmdLine As CommandLineBuilder = New CommandLineBuilder(_appDescr.BuildStartupArgList)
        ' Nothing or an empty array adds no arguments.
        If additionalArgs IsNot Nothing AndAlso additionalArgs.Length > 0 Then cmdLine.AddRange(additionalArgs)
        If _dbSyncMode Then cmdLine.SetArgument("/dbsync")
        Return cmdLine.ToArray
    End Function

    Public Sub Shutdown()
        _appService.Shutdown()
    End Sub

    Public Sub WaitForInitializationThreadEnd()
        _appService.WaitForInitializationThreadEnd()
    End Sub

    Public Sub WaitForInitializationThreadEnd(ByVal timeToWait As System.TimeSpan)
        _appService.WaitForInitializationThreadEnd(timeToWait)
    End Sub

    ''' <summary>
    ''' Without this, the default remoting lease would expire after idle time. Later calls from the
    ''' other domain would then fail.
    ''' </summary>
    Public Overrides Function InitializeLifetimeService() As Object
        ' Result instance should have infinite lifetime so the other domain can communicate with this one.
        Return Nothing
    End Function
End Class
End Namespace
