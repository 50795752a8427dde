Imports ELBEFEN.Dravimex.Hosting.Service
Imports ELBEFEN.Dravimex.Hosting.Service.AppHost

' The example's description: names, no DBSync, no restarts; it keeps the base StartConfigApplication,
' so the host's ConfigForm is its window.
Public Class ExampleApplicationDescription
    Inherits RadixApplicationDescription

    Public Overrides ReadOnly Property DefaultServiceName As String
        Get
            Return "HostingExample"
        End Get
    End Property

    Public Overrides ReadOnly Property ServiceDisplayName As String
        Get
            Return "Hosting Example"
        End Get
    End Property

    Public Overrides ReadOnly Property RuntimeTypeName As String
        Get
            ' Names ExampleService, the same type that CreateAppServiceInstantiator builds.
            Return GetType(ExampleService).FullName
        End Get
    End Property

    Public Overrides ReadOnly Property InitializationTypeName As String
        Get
            Return String.Empty
        End Get
    End Property

    ''' <summary>
    ''' This flag and the four below are all False. ExampleService declares the
    ''' initialization-thread events but never raises them, and its WaitForInitializationThreadEnd
    ''' returns at once.
    ''' </summary>
    Public Overrides ReadOnly Property DBSyncSupported As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property ShutdownOnInitializationThreadExit As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property RestartOnInitializationThreadExit As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property ShutdownOnInitializationThreadException As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property RestartOnInitializationThreadException As Boolean
        Get
            Return False
        End Get
    End Property

    Protected Overrides Function CreateAppServiceInstantiator() As IAppService
        ' Each call makes a new ExampleService. The returned IAppService is the object whose Run
        ' and Shutdown are called.
        Return New ExampleService()
    End Function

End Class
