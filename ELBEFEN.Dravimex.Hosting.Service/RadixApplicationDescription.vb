' Describes one hosted application. Subclasses supply the service names, the runtime and
' initialization type names, the thread-exit and exception flags, and the IAppService
' instantiator; the base class supplies overridable defaults for service info, installation,
' startup arguments, app domains and the configuration UI. Program chooses a run mode and calls
' into it through CreateService, StartConfigApplication, CreateNewServiceInfo or OnUnknownRunType.
' AppHostMessenger calls CreateAppServiceInstantiator and BuildStartupArgList. The "Server" and
' "ClientRuntime" domains are both built from HostedDomainConfigurationFile, and the folder of
' that file becomes each domain's application base.
Imports ELBEFEN.Dravimex.Hosting.Service.AppHost
Imports ELBEFEN.Dravimex.Config

Public MustInherit Class RadixApplicationDescription

    Private Const AppUrlConfigKeyName As String = "Application.Server.Url"

    ''' <summary>
    ''' Holds the value set through HostedDomainConfigurationFile; when it is Nothing or empty, the
    ''' getter falls back to the current domain's configuration file.
    ''' </summary>
    Private _configFile As String

    Public MustOverride ReadOnly Property DefaultServiceName As String
    Public MustOverride ReadOnly Property ServiceDisplayName As String

    Public MustOverride ReadOnly Property RuntimeTypeName As String
    Public MustOverride ReadOnly Property InitializationTypeName As String
    Public MustOverride ReadOnly Property DBSyncSupported() As Boolean
    ' 20080404 - new flag for whether initialization thread exit results in server shutdown
    Public MustOverride ReadOnly Property ShutdownOnInitializationThreadExit() As Boolean
    ' 20080404 - new flag for whether initialization thread exit results in server RESTart (well, shutdown-only for now)
    Public MustOverride ReadOnly Property RestartOnInitializationThreadExit() As Boolean
    Public MustOverride ReadOnly Property ShutdownOnInitializationThreadException() As Boolean
    Public MustOverride ReadOnly Property RestartOnInitializationThreadException() As Boolean

    ''' <summary>
    ''' Each AppHostMessenger calls this once while it is being built. It subscribes to the returned
    ''' service's events, forwards them to ApplicationHost, and later runs the service with
    ''' BuildStartupArgList's output.
    ''' </summary>
    Protected Friend MustOverride Function CreateAppServiceInstantiator() As ELBEFEN.Dravimex.Hosting.Service.AppHost.IAppService


    ''' <summary>
    ''' Prefers the display name stored on the current ServiceInfo and falls back to
    ''' ServiceDisplayName when there is no service info or its name is empty; appDescr itself must
    ''' not be Nothing.
    ''' </summary>
    Public Shared Function GetApplicationDescriptionText(ByVal appDescr As RadixApplicationDescription) As String
        If appDescr.ServiceInfo Is Nothing OrElse String.IsNullOrEmpty(appDescr.ServiceInfo.DisplayName) Then
            Return appDescr.ServiceDisplayName
        Else
            Return appDescr.ServiceInfo.DisplayName
        End If
    End Function

    Public Overridable ReadOnly Property ServiceDescription() As String
        Get
            Return String.Empty
        End Get
    End Property

    ''' <summary>
    ''' By default this is the shared current service; Program's RunAsService and
    ''' RestartServiceWithAlert throw when it is Nothing or reports that it does not exist.
    ''' </summary>
    Public Overridable ReadOnly Property ServiceInfo() As ServiceInfo
        Get
            Return Hosting.Service.ServiceInfo.CurrentService
        End Get
    End Property

    Protected Friend Overridable Sub RefreshServiceInfo()
        Hosting.Service.ServiceInfo.RefreshCurrentService()
    End Sub

    Protected Friend Overridable ReadOnly Property CustomizeServiceInstall() As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Builds an unsaved ServiceInfo with automatic startup; Program.InstallService saves it. If
    ''' serviceDisplaySuffix comes back non-empty it is appended after a space, so display name "X"
    ''' with suffix "2" becomes "X 2".
    ''' </summary>
    Protected Friend Overridable Function CreateNewServiceInfo() As ServiceInfo

        Dim serviceDisplaySuffix As String = Nothing
        Dim serviceName As String = Nothing
        If AllowMultipleServicesPerMachine Then
            serviceName = Hosting.Service.ServiceInfo.GetNewServiceName(DefaultServiceName, False, serviceDisplaySuffix)
        Else
            serviceName = DefaultServiceName
        End If
        Dim s As ServiceInfo = New ServiceInfo(serviceName)
        s.StartType = Hosting.Service.ServiceInfo.StartupTypes.Automatic
        s.DisplayName = ServiceDisplayName
        If Not String.IsNullOrEmpty(serviceDisplaySuffix) Then
            s.DisplayName &= " " & serviceDisplaySuffix
        End If
        s.Description = ServiceDescription
        Return s
    End Function

    Protected Overridable ReadOnly Property AllowMultipleServicesPerMachine() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Resolution order is the explicit value, then the current domain's configuration file. Only
    ''' paths starting with "." are made absolute against the base directory, e.g. ".\server.config"
    ''' with base "C:\App\" gives "C:\App\server.config"; other paths are returned unchanged, and
    ''' the result can be Nothing if neither source is set.
    ''' </summary>
    Public Overridable Property HostedDomainConfigurationFile() As String
        Get
            Dim configFile As String = _configFile
            If String.IsNullOrEmpty(configFile) Then
                configFile = AppDomain.CurrentDomain.SetupInformation.ConfigurationFile
            End If
            If Not String.IsNullOrEmpty(configFile) AndAlso configFile.StartsWith(".") Then
                configFile = System.IO.Path.GetFullPath(System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, configFile))
            End If
            Return configFile
        End Get
        Set(ByVal value As String)
            _configFile = value
        End Set
    End Property


    Public Overridable ReadOnly Property RestartServerOnInitializationThreadEnd() As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Array of strings to look for in command line args - looks for baseArgKey or (baseArgKey + argument).
    ''' Designed for checking for existence of args without cut-and-paste processing.
    ''' To retrieve values for the args, use the CommandLineArgs class created from the args found at runtime.
    ''' </summary>
    ''' <remarks>
    ''' Return Nothing to look for all command line args (default).
    ''' Return empty array to disable command line processing.
    ''' Return array of arguments for the subset of args to include.
    ''' Always add command line args not included here to the command line and wait for the application initialization
    ''' process to handle them, either in ApplyCommandLineArgs, or during Starting or Started events on the App class.
    ''' </remarks>
    Protected Friend Overridable Function BuildHostedAppDomainArgList() As String()
        Return New String() {}
    End Function

    ''' <summary>
    ''' Creates the command line arguments to include when re-running as a service.  Typically run-type=service,
    ''' runtime type, and initialization type.
    ''' </summary>
    Protected Friend Overridable Function BuildStartupArgList() As String()
        ' Empty type names add no argument at all. AppHostMessenger then appends the caller's
        ' arguments and, in DB sync mode, "/dbsync" after these.
        Dim cmdLine As CommandLineBuilder = New CommandLineBuilder
        ' We don't always add the run type here because the command is added in the service control manager project string.
        If Not String.IsNullOrEmpty(RuntimeTypeName) Then cmdLine.SetArgument("/runtime:", RuntimeTypeName)
        If Not String.IsNullOrEmpty(InitializationTypeName) Then cmdLine.SetArgument("/inittype:", InitializationTypeName)
        Return cmdLine.ToArray
    End Function

    Protected Friend Function CreateApplicationHost() As AppHost.ApplicationHost
        Return New ELBEFEN.Dravimex.Hosting.Service.AppHost.ApplicationHost(Me)
    End Function

    ''' <summary>
    ''' Creates the "Server" domain with the current domain's evidence. It uses the grant set from
    ''' the current ApplicationTrust when one exists and an unrestricted set otherwise; only
    ''' NotImplementedException is swallowed while reading the trust, so any other exception
    ''' propagates.
    ''' </summary>
    Protected Friend Function CreateProcessingAppDomain() As AppDomain
        Dim setup As AppDomainSetup = CreateProcessingAppDomainSetup()
        Dim trust As Security.PermissionSet = Nothing
        Try
            If AppDomain.CurrentDomain.ApplicationTrust IsNot Nothing AndAlso AppDomain.CurrentDomain.ApplicationTrust.DefaultGrantSet IsNot Nothing Then
                trust = AppDomain.CurrentDomain.ApplicationTrust.DefaultGrantSet.PermissionSet
            End If
        Catch ex As NotImplementedException
            ' Mono has no ApplicationTrust: no grant set.
        End Try
        If trust Is Nothing Then trust = New Security.PermissionSet(Security.Permissions.PermissionState.Unrestricted)
        Dim domain As AppDomain = AppDomain.CreateDomain("Server", AppDomain.CurrentDomain.Evidence, setup, trust, Nothing)
        Return domain
    End Function

    Protected Overridable Function CreateProcessingAppDomainSetup() As AppDomainSetup
        Dim appSetup As New AppDomainSetup
        appSetup.ConfigurationFile = HostedDomainConfigurationFile
        ' Taking the application base from the configuration file's folder makes assemblies load
        ' from the same directory the config lives in; a Nothing configuration file leaves the
        ' base as Nothing.
        appSetup.ApplicationBase = System.IO.Path.GetDirectoryName(appSetup.ConfigurationFile)
        Return appSetup
    End Function

    Public Overridable Function CreateService() As System.ServiceProcess.ServiceBase
        Return New ELBEFEN.Dravimex.Hosting.Service.ServiceProcess.BaseService(Me)
    End Function

    ''' <summary>
    ''' Program.RunConfiguration runs this on its STA thread. Application.Run blocks until the form
    ''' closes, which is what lets that thread's Join return; the text-rendering default must be set
    ''' before any window is created.
    ''' </summary>
    Public Overridable Sub StartConfigApplication()
        Application.SetCompatibleTextRenderingDefault(False)
        Application.EnableVisualStyles()
        Application.Run(CreateConfigForm)
    End Sub

    Protected Overridable Function CreateConfigForm() As Form
        Return New ELBEFEN.Dravimex.Hosting.Service.UI.ConfigForm(Me)
    End Function

    Protected Friend Overridable ReadOnly Property ConfigurationSupportLevel() As ConfigurationSupportLevel
        Get
            Return ConfigurationSupportLevel.All
        End Get
    End Property

    Protected Friend Overridable Function GetConfigurationAssemblies() As Reflection.Assembly()
        Return Nothing
    End Function

    Protected Friend Overridable Function GetConfigurationTypes() As Type()
        Return Nothing
    End Function

    Protected Friend Overridable ReadOnly Property ClientRuntimeSupported() As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' The base getter always throws, so only overrides supply a value.
    ''' </summary>
    Protected Friend Overridable ReadOnly Property ClientRuntimeTypeName() As String
        Get
            Throw New NotImplementedException
        End Get
    End Property

    Protected Friend Overridable ReadOnly Property ClientInitializationTypeName() As String
        Get
            Throw New NotImplementedException
        End Get
    End Property


    Protected Friend Overridable ReadOnly Property ClientApplicationIcon() As System.Drawing.Icon
        Get
            ' Loads the "wfc.ico" resource from the Windows Forms assembly, scoped by the
            ' namespace of Form, and creates a new Icon on every read.
            Return New System.Drawing.Icon(GetType(Form), "wfc.ico")
        End Get
    End Property
    Protected Friend Overridable ReadOnly Property ClientLogoImage() As System.Drawing.Image
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Uses the same grant-set and evidence rules as CreateProcessingAppDomain, but names the
    ''' domain "ClientRuntime" and takes its setup from its own overridable hook.
    ''' </summary>
    Protected Friend Function CreateClientRuntimeAppDomain() As AppDomain
        Dim setup As AppDomainSetup = CreateClientRuntimeAppDomainSetup()
        Dim trust As Security.PermissionSet = Nothing
        Try
            If AppDomain.CurrentDomain.ApplicationTrust IsNot Nothing AndAlso AppDomain.CurrentDomain.ApplicationTrust.DefaultGrantSet IsNot Nothing Then
                trust = AppDomain.CurrentDomain.ApplicationTrust.DefaultGrantSet.PermissionSet
            End If
        Catch ex As NotImplementedException
            ' Mono has no ApplicationTrust: no grant set.
        End Try
        If trust Is Nothing Then trust = New Security.PermissionSet(Security.Permissions.PermissionState.Unrestricted)
        Dim domain As AppDomain = AppDomain.CreateDomain("ClientRuntime", AppDomain.CurrentDomain.Evidence, setup, trust, Nothing)
        Return domain
    End Function

    Protected Overridable Function CreateClientRuntimeAppDomainSetup() As AppDomainSetup
        Dim appSetup As New AppDomainSetup
        appSetup.ConfigurationFile = HostedDomainConfigurationFile
        appSetup.ApplicationBase = System.IO.Path.GetDirectoryName(appSetup.ConfigurationFile)
        Return appSetup
    End Function

    ''' <summary>
    ''' Program calls this for unrecognized "/run:" values; returning False makes Program throw
    ''' InvalidOperationException, so an override that handles the run type returns True.
    ''' </summary>
    Protected Friend Overridable Function OnUnknownRunType(ByVal runType As String) As Boolean
        Return False
    End Function

    Public Overridable Function GetVersionDescription() As String
        ' When the entry assembly has no file location, the assembly version is reported;
        ' otherwise the file version from the file's version resource is used, and the two can
        ' differ.
        If String.IsNullOrEmpty(Reflection.Assembly.GetEntryAssembly.Location) Then
            Return Reflection.Assembly.GetEntryAssembly.GetName.Version.ToString
        Else
            Return FileVersionInfo.GetVersionInfo(Reflection.Assembly.GetEntryAssembly.Location).FileVersion
        End If
    End Function


End Class
