Imports System.Reflection
Imports System.Reflection.Emit
Imports System.Threading
Imports ELBEFEN.Dravimex.Hosting.Service
Imports ELBEFEN.Dravimex.Hosting.Service.AppHost

Namespace Hosting

    ''' <summary>
    ''' Run modes of Program.RunFromMain, started as a program starts them: from the Main of an exe,
    ''' in a domain whose entry assembly that exe is, so the hosted "Server" domain can run it again.
    ''' </summary>
    Public Class ProgramRunModeTests

        ''' <summary>
        ''' The test expects the domain name "Server" followed by exactly the two startup switches
        ''' built from TestDescription's RuntimeTypeName and InitializationTypeName, so the
        ''' /testout: argument that reaches the hosted Main is not among the args Run receives. Only
        ''' WaitForService is called, so the test passes as soon as the service has written its
        ''' file, whether or not the debug run has returned.
        ''' </summary>
        <Fact>
        Public Sub DebugRunStartsServiceInHostedDomainWithStartupArgs()
            ' Using makes Dispose unload the test domain and delete the temp folder even when an
            ' assertion throws.
            Using run As New HostedRun
                run.Start("/run:debug")
                Dim received As String() = run.WaitForService()
                Assert.Equal(New String() {"Server", "/runtime:Tests.Runtime", "/inittype:Tests Init"}, received)
            End Using
        End Sub

        ''' <summary>
        ''' The DBSync path goes through the host branch of HostTestEntry.Main rather than
        ''' RunFromMain, and the service is expected to receive the same args as a debug run plus a
        ''' trailing /dbsync.
        ''' </summary>
        <Fact>
        Public Sub DBSyncHostHandsDBSyncToService()
            Using run As New HostedRun
                run.Start(HostTestEntry.DBSyncHostArg)
                ' Join is given a 60 second limit, so a host that never stops fails this assertion
                ' instead of blocking the test run.
                Assert.True(run.WaitForExit())
                Assert.Equal(New String() {"Server", "/runtime:Tests.Runtime", "/inittype:Tests Init", "/dbsync"}, run.WaitForService())
            End Using
        End Sub

        <Fact>
        Public Sub UnknownRunTypeIsRejected()
            Using run As New HostedRun
                ' An unknown run type surfaces as the exception ExecuteAssembly throws, which
                ' Start's worker thread stores in Failure.
                run.Start("/run:sideways")
                Assert.True(run.WaitForExit())
                ' Assert.IsType requires the exact type, so a subclass of
                ' InvalidOperationException would fail, and it returns the value already cast for
                ' the message check.
                Dim ex As InvalidOperationException = Assert.IsType(Of InvalidOperationException)(run.Failure)
                Assert.Contains("sideways", ex.Message)
                ' A missing output file shows the service's Run was never called.
                Assert.False(File.Exists(run.ServiceOutPath))
                ' The host's log gets the failure, in the folder the settings name.
                Dim logFile As String = Path.Combine(run.Folder, "Logs", "HostServiceLog.logx")
                ' The log is polled every 100 ms for up to 20 seconds. The loop stops early once
                ' "'sideways' mode" appears, and the assertion below then checks for a different
                ' phrase in the same file.
                Dim deadline As DateTime = DateTime.Now.AddSeconds(20)
                Do Until (File.Exists(logFile) AndAlso ReadShared(logFile).Contains("'sideways' mode")) OrElse DateTime.Now > deadline
                    Thread.Sleep(100)
                Loop
                Assert.Contains("Invalid run type: sideways.", ReadShared(logFile))
            End Using
        End Sub

        ''' <summary>
        ''' FileShare.ReadWrite Or FileShare.Delete lets the read open a log that another handle
        ''' still holds open for writing or deleting, where a plain read could fail with a sharing
        ''' violation.
        ''' </summary>
        Private Shared Function ReadShared(ByVal path As String) As String
            Using reader As New StreamReader(New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete))
                Return reader.ReadToEnd
            End Using
        End Function

        ''' <summary>
        ''' An exe emitted into a temp folder, whose Main calls HostTestEntry.Main, run in a domain of
        ''' its own that reads its settings (the log folder) from the temp folder.
        ''' </summary>
        Private NotInheritable Class HostedRun
            Implements IDisposable

            ''' <summary>
            ''' The "N" format gives 32 hex digits without hyphens, so each HostedRun gets its own
            ''' folder for the exe, config, logs and service file, and runs never see each other's
            ''' output.
            ''' </summary>
            Private ReadOnly _folder As String = Path.Combine(Path.GetTempPath(), "hosting-" & Guid.NewGuid.ToString("N"))
            Private ReadOnly _domain As AppDomain
            Private ReadOnly _exePath As String
            Private _thread As Thread
            ''' <summary>
            ''' Written by the worker thread when ExecuteAssembly throws; Nothing means the exe has
            ''' not failed, either because it is still running or because it returned normally.
            ''' </summary>
            Public Failure As Exception

            ''' <summary>
            ''' The folder must exist before EmitExe saves into it, and the exe must exist before
            ''' the domain is created from a setup that names its config file.
            ''' </summary>
            Public Sub New()
                Directory.CreateDirectory(_folder)
                _exePath = EmitExe(_folder)
                ' The exe path plus ".config" is the conventional application config name, and it
                ' is also set explicitly on the domain setup below.
                Dim configFile As String = _exePath & ".config"
                ' The log folder setting points under the temp folder, so UnknownRunTypeIsRejected
                ' finds the host's log at Folder\Logs.
                File.WriteAllText(configFile, "<?xml version=""1.0""?><configuration><appSettings>" &
                    "<add key=""(Log Defaults).Log Folder"" value=""" & Path.Combine(_folder, "Logs") & """/>" &
                    "</appSettings></configuration>")
                Dim setup As New AppDomainSetup
                ' The exe lives in the temp folder, but the domain's base is the test binaries'
                ' folder, so the test assembly and its references resolve from there.
                setup.ApplicationBase = HostTestEntry.BinFolder
                setup.ConfigurationFile = configFile
                _domain = AppDomain.CreateDomain("TestHost", Nothing, setup)
            End Sub

            Public ReadOnly Property Folder As String
                Get
                    Return _folder
                End Get
            End Property

            Public ReadOnly Property ServiceOutPath As String
                Get
                    Return Path.Combine(_folder, "service.txt")
                End Get
            End Property

            ''' <summary>
            ''' Each argument is a prefix joined to its value with no space, for example "/testout:"
            ''' &amp; Folder &amp; "\service.txt". HostTestEntry.Main finds it by that prefix.
            ''' </summary>
            Public Sub Start(ByVal arg As String)
                Dim args As String() = {HostTestEntry.OutArg & ServiceOutPath, arg}
                ' ExecuteAssembly blocks until the exe's Main returns, so it runs on a separate
                ' thread and the test can poll for the service output while the host is still
                ' running.
                _thread = New Thread(
                    Sub()
                        Try
                            _domain.ExecuteAssembly(_exePath, args)
                        Catch ex As Exception
                            Failure = ex
                        End Try
                    End Sub)
                ' A background thread does not keep the test process alive if a debug run never
                ' returns.
                _thread.IsBackground = True
                _thread.Start()
            End Sub

            Public Function WaitForExit() As Boolean
                Return _thread.Join(TimeSpan.FromSeconds(60))
            End Function

            ''' <summary>
            ''' The service's domain name and the args its Run received.
            ''' </summary>
            Public Function WaitForService() As String()
                Dim deadline As DateTime = DateTime.Now.AddSeconds(60)
                ' The wait ends on the first of three things: the service file appears, 60 seconds
                ' pass, or the worker records a failure.
                Do Until File.Exists(ServiceOutPath) OrElse DateTime.Now > deadline OrElse Failure IsNot Nothing
                    Thread.Sleep(100)
                Loop
                ' Wrapping keeps the original exception as InnerException, so the test output
                ' shows why the hosted run failed.
                If Failure IsNot Nothing Then Throw New Exception("Run failed", Failure)
                Assert.True(File.Exists(ServiceOutPath), "The hosted service did not run.")
                ' The split on line feeds mirrors TestService.Run's join: element 0 is the
                ' domain's friendly name and the rest are the args.
                Return File.ReadAllText(ServiceOutPath).Split(ControlChars.Lf)
            End Function

            Private Shared Function EmitExe(ByVal folder As String) As String
                ' The assembly is defined in the current domain with Save access only, so it is
                ' written to the folder rather than run here. The separate domain loads it from
                ' disk.
                Dim builder As AssemblyBuilder = AppDomain.CurrentDomain.DefineDynamicAssembly(New AssemblyName("HostTestApp"), AssemblyBuilderAccess.Save, folder)
                ' The module's file name equals the one passed to Save, so the module is written
                ' into the single exe.
                Dim moduleBuilder As ModuleBuilder = builder.DefineDynamicModule("HostTestApp", "HostTestApp.exe")
                Dim typeBuilder As TypeBuilder = moduleBuilder.DefineType("HostTestApp.Program", TypeAttributes.Public Or TypeAttributes.Class)
                Dim main As MethodBuilder = typeBuilder.DefineMethod("Main", MethodAttributes.Public Or MethodAttributes.Static, GetType(Void), {GetType(String())})
                Dim il As ILGenerator = main.GetILGenerator
                ' Main's IL pushes its string array argument and calls HostTestEntry.Main with it,
                ' forwarding every argument unchanged.
                il.Emit(OpCodes.Ldarg_0)
                il.Emit(OpCodes.Call, GetType(HostTestEntry).GetMethod("Main"))
                il.Emit(OpCodes.Ret)
                ' CreateType must complete the type before the assembly can be saved.
                typeBuilder.CreateType()
                ' ConsoleApplication makes the saved file a console exe whose entry point is the
                ' emitted Main.
                builder.SetEntryPoint(main, PEFileKinds.ConsoleApplication)
                builder.Save("HostTestApp.exe")
                Return Path.Combine(folder, "HostTestApp.exe")
            End Function

            ''' <summary>
            ''' Each step has its own Try so that a failed unload still lets the folder be deleted.
            ''' Unloading first means the domain no longer holds the files it loaded when the delete
            ''' runs.
            ''' </summary>
            Public Sub Dispose() Implements IDisposable.Dispose
                Try
                    AppDomain.Unload(_domain)
                Catch
                End Try
                Try
                    Directory.Delete(_folder, True)
                Catch
                End Try
            End Sub
        End Class

    End Class

    ''' <summary>
    ''' Main of the emitted test exe: runs Program.RunFromMain with the test's description, or, for
    ''' DBSyncHostArg, starts a host in DBSync mode as the configuration window's DBSync button does.
    ''' </summary>
    Public NotInheritable Class HostTestEntry
        Public Const OutArg As String = "/testout:"
        Public Const DBSyncHostArg As String = "/testdbsynchost"

        ''' <summary>
        ''' The test binaries' folder, also when the runner shadow-copies them.
        ''' </summary>
        Public Shared ReadOnly Property BinFolder As String
            Get
                ' CodeBase is the assembly's original location as a file URI even when it was
                ' loaded from a shadow copy, and LocalPath turns that URI into a file system path.
                Return Path.GetDirectoryName(New Uri(GetType(HostTestEntry).Assembly.CodeBase).LocalPath)
            End Get
        End Property

        Public Shared Sub Main(ByVal args As String())
            ' First throws InvalidOperationException when no argument starts with OutArg. The
            ' hosted domain's Main gets this argument only through
            ' TestDescription.BuildHostedAppDomainArgList.
            Dim outPath As String = args.First(Function(a) a.StartsWith(OutArg)).Substring(OutArg.Length)
            Dim descr As New TestDescription(outPath)
            ' This branch stands in for the configuration window, so it builds the host itself
            ' instead of going through RunFromMain.
            If args.Contains(DBSyncHostArg) Then
                Dim host As ApplicationHost = descr.CreateApplicationHost
                ' DBSync mode is enabled before Start, then the thread waits for initialization to
                ' end and stops the host, so Main returns and HostedRun.WaitForExit can succeed.
                host.EnableDBSyncMode()
                host.Start()
                host.WaitForInitializationThreadEnd()
                host.Stop()
            Else
                ' The full argument list, including the /testout: entry, is passed on to
                ' RunFromMain.
                Program.RunFromMain(descr, args)
            End If
        End Sub
    End Class

    Friend Class TestDescription
        Inherits RadixApplicationDescription

        Private ReadOnly _outPath As String

        Public Sub New(ByVal outPath As String)
            _outPath = outPath
        End Sub

        ''' <summary>
        ''' These overrides supply the names that appear in the expected service args, for example
        ''' "/runtime:Tests.Runtime" and "/inittype:Tests Init".
        ''' </summary>
        Public Overrides ReadOnly Property DefaultServiceName As String = "HostingTests"
        Public Overrides ReadOnly Property ServiceDisplayName As String = "Hosting Tests"
        Public Overrides ReadOnly Property RuntimeTypeName As String = "Tests.Runtime"
        Public Overrides ReadOnly Property InitializationTypeName As String = "Tests Init"
        Public Overrides ReadOnly Property DBSyncSupported As Boolean = True
        Public Overrides ReadOnly Property ShutdownOnInitializationThreadExit As Boolean = False
        Public Overrides ReadOnly Property RestartOnInitializationThreadExit As Boolean = False
        Public Overrides ReadOnly Property ShutdownOnInitializationThreadException As Boolean = False
        Public Overrides ReadOnly Property RestartOnInitializationThreadException As Boolean = False

        ''' <summary>
        ''' Each call returns a new TestService that writes to the same output path.
        ''' </summary>
        Protected Overrides Function CreateAppServiceInstantiator() As IAppService
            Return New TestService(_outPath)
        End Function

        ''' <summary>
        ''' Hands the output path on to the hosted domain's Main.
        ''' </summary>
        Protected Overrides Function BuildHostedAppDomainArgList() As String()
            ' Without this entry, HostTestEntry.Main in the hosted domain would find no /testout:
            ' argument and its First call would throw.
            Return {HostTestEntry.OutArg & _outPath}
        End Function

        ''' <summary>
        ''' The binaries stay with the tests; only the settings file is in the temp folder.
        ''' </summary>
        Protected Overrides Function CreateProcessingAppDomainSetup() As AppDomainSetup
            ' The base setup is kept, and only its ApplicationBase is redirected to where the test
            ' binaries are.
            Dim setup As AppDomainSetup = MyBase.CreateProcessingAppDomainSetup()
            setup.ApplicationBase = HostTestEntry.BinFolder
            Return setup
        End Function
    End Class

    ''' <summary>
    ''' Writes its domain's name and the args Run receives to a file.
    ''' </summary>
    Friend Class TestService
        Implements IAppService

        Private ReadOnly _outPath As String

        Public Sub New(ByVal outPath As String)
            _outPath = outPath
        End Sub

        Public Event MainInitiating As EventHandler Implements IAppService.MainInitiating
        Public Event ApplicationRestartRequest As EventHandler Implements IAppService.ApplicationRestartRequest
        Public Event InitializationThreadExit As EventHandler Implements IAppService.InitializationThreadExit
        Public Event InitializationThreadExiting As EventHandler Implements IAppService.InitializationThreadExiting
        Public Event InitializationThreadException As ThreadExceptionEventHandler Implements IAppService.InitializationThreadException
        Public Event ShutdownInitiated As EventHandler Implements IAppService.ShutdownInitiated

        Public Sub Run(ByVal args() As String, ByVal hostInfoTypeName As String) Implements IAppService.Run
            ' Writing to a .tmp file and then moving it means the polling in WaitForService never
            ' reads a half-written file. File.Move throws if the target already exists, so each
            ' run needs a fresh output path, which each HostedRun's own folder provides.
            File.WriteAllText(_outPath & ".tmp", AppDomain.CurrentDomain.FriendlyName & ControlChars.Lf & String.Join(ControlChars.Lf, args))
            File.Move(_outPath & ".tmp", _outPath)
        End Sub

        Public Sub Shutdown() Implements IAppService.Shutdown
        End Sub

        Public Sub WaitForInitializationThreadEnd() Implements IAppService.WaitForInitializationThreadEnd
        End Sub

        ''' <summary>
        ''' Reports at once that the initialization thread has ended, because this service starts
        ''' none.
        ''' </summary>
        Public Function WaitForInitializationThreadEnd(ByVal timeToWait As TimeSpan) As Boolean Implements IAppService.WaitForInitializationThreadEnd
            Return True
        End Function
    End Class

End Namespace
