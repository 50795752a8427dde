''' <summary>
''' Command-line switch texts, four ending in a colon and two without, plus an alert spacing of 15
''' minutes.
''' </summary>
Friend Module Globals
    Public Const RunTypeArg As String = "/run:"
    Public Const DbSyncInvokeArg As String = "/dbsync"
    Public Const InitializationTypeNameArg As String = "/inittype:"
    Public Const RuntimeConfigTypeNameArg As String = "/runtime:"
    Public Const HostArg As String = "/host:"
    Public Const MinutesBetweenAlerts As Integer = 15
    Public Const AutoFullSyncArgName As String = "/autofullsync"

End Module

''' <summary>
''' Run type strings. Public and Friend reach the same code here, because the Friend module already
''' limits every member to this assembly.
''' </summary>
Friend Module RunTypes
    Public Const HostedService As String = "service"
    Friend Const InProcess As String = "inproc"
    Public Const InProcessWithUI As String = "inproc_ui"
    Public Const Debug As String = "debug"
    Public Const RestartWithAlert As String = "restart"
    Friend Const ServiceInstaller As String = "service_install"
    Friend Const ServiceInstallerAuto As String = "service_install_auto"
    Friend Const ClientDebugTcp As String = "client_tcp"
    Friend Const ClientDebugDev As String = "client_dev"
    Friend Const Install As String = "install"
    Friend Const InstallFinalize As String = "install_finalize"

End Module
