Imports System.ComponentModel
Imports System.Reflection
Imports System.Windows.Forms
Imports ELBEFEN.Dravimex.Config
Imports ELBEFEN.Dravimex.Config.ComponentModel
Imports ELBEFEN.Dravimex.Hosting.Service
Imports ELBEFEN.Dravimex.Hosting.Service.AppHost
Imports ELBEFEN.Dravimex.Hosting.Service.UI

Namespace HostUI

    ''' <summary>A description whose config modules come from the hosting assembly alone.</summary>
    Public Class TestApplicationDescription
        Inherits RadixApplicationDescription

        Public Overrides ReadOnly Property DefaultServiceName As String
            Get
                Return "HostUITest"
            End Get
        End Property
        Public Overrides ReadOnly Property ServiceDisplayName As String
            Get
                Return "Host UI Test"
            End Get
        End Property
        Public Overrides ReadOnly Property RuntimeTypeName As String
            Get
                Return String.Empty
            End Get
        End Property
        Public Overrides ReadOnly Property InitializationTypeName As String
            Get
                Return String.Empty
            End Get
        End Property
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
            ' Throws NotSupportedException: these tests only read config, state and logs and never
            ' start a service.
            Throw New NotSupportedException()
        End Function
        Protected Overrides ReadOnly Property ConfigurationSupportLevel As ConfigurationSupportLevel
            Get
                Return ConfigurationSupportLevel.Declared
            End Get
        End Property
        Protected Overrides Function GetConfigurationAssemblies() As Assembly()
            Return New Assembly() {GetType(RadixApplicationDescription).Assembly}
        End Function
    End Class

    ''' <summary>Opens BaseConfigForm's config members to the test.</summary>
    Public Class TestConfigForm
        Inherits BaseConfigForm

        Public Sub New()
            MyBase.New(New TestApplicationDescription())
        End Sub
        Public Sub Load()
            LoadConfig()
        End Sub
        Public Sub Save()
            SaveConfigChanges()
        End Sub
        Public ReadOnly Property LoadedModules As ConfigModule()
            Get
                Return Modules
            End Get
        End Property
    End Class

    Public Class HostFormTests

        ' Runs in a domain of its own whose .config is the given file, as an exe's would be.
        Public Class Runner
            Inherits MarshalByRefObject

            Public Function EditAndSave(ByVal server As String) As String
                Using form As New TestConfigForm()
                    form.Load()
                    ' Single throws if there is no module of that name, or more than one.
                    Dim mail As ConfigModule = form.LoadedModules.Single(Function(m) m.Name = "Host Service")
                    Dim before As Boolean = form.HasConfigChanges
                    TypeDescriptor.GetProperties(mail)("Email Server").SetValue(mail, server)
                    Dim edited As Boolean = form.HasConfigChanges
                    form.Save()
                    Return String.Join("|", before, edited, form.HasConfigChanges)
                End Using
            End Function

            Public Function ReadServiceState() As String
                Using state As New ServiceStateComponent()
                    Dim label As New ServiceStatusToolstripLabel()
                    label.ServiceStateComponent = state
                    state.ApplicationDescription = New TestApplicationDescription()
                    ' The label is attached before ApplicationDescription is set, so its text
                    ' follows the state read for that description, e.g. "Service: Not Installed".
                    Return String.Join("|", state.IsServiceInstalled, state.ServiceStatus, label.Text)
                End Using
            End Function

            Public Function ResolveLogs() As String()
                Return LogProvider.ResolveLogs(New TestApplicationDescription()).Select(Function(l) l.LogName & "=" & l.LogFilePath).ToArray()
            End Function
        End Class

        ''' <summary>
        ''' Takes key/value pairs in order, so the count must be even. A GUID in the file name keeps
        ''' each test's file apart.
        ''' </summary>
        Private Shared Function WriteConfig(ByVal ParamArray keyValues As String()) As String
            Dim sb As New Text.StringBuilder("<?xml version=""1.0"" encoding=""utf-8""?>" & vbLf & "<configuration>" & vbLf & "  <appSettings>" & vbLf)
            For i As Integer = 0 To keyValues.Length - 1 Step 2
                sb.AppendFormat("    <add key=""{0}"" value=""{1}"" />" & vbLf, keyValues(i), keyValues(i + 1))
            Next
            sb.Append("  </appSettings>" & vbLf & "</configuration>" & vbLf)
            Dim filePath As String = Path.Combine(Path.GetTempPath(), "hostui-" & Guid.NewGuid().ToString("N") & ".config")
            System.IO.File.WriteAllText(filePath, sb.ToString())
            Return filePath
        End Function

        ' With entryExe, the domain first runs that program with /run:service_install, which only sets
        ' the domain up (as the host's own installer domain does), so it has an entry assembly.
        Private Shared Function InDomain(Of T)(ByVal configFile As String, ByVal body As Func(Of Runner, T), Optional ByVal entryExe As String = Nothing) As T
            Dim setup As New AppDomainSetup()
            setup.ApplicationBase = AppDomain.CurrentDomain.BaseDirectory
            setup.ConfigurationFile = configFile
            Dim domain As AppDomain = AppDomain.CreateDomain("hostui-test", Nothing, setup)
            Try
                ' Set before anything runs in the new domain, so the config code there finds this
                ' flag from its first use.
                domain.SetData("UseExplicitConfigLocation", True)
                ' With entryExe, that program runs with /run:service_install before the Runner is
                ' created.
                If entryExe IsNot Nothing Then domain.ExecuteAssembly(entryExe, New String() {"/run:service_install"})
                ' Runner is a MarshalByRefObject, so r is a proxy and every call on it runs inside
                ' the new domain with its own config file.
                Dim r As Runner = CType(domain.CreateInstanceAndUnwrap(GetType(Runner).Assembly.FullName, GetType(Runner).FullName), Runner)
                Return body(r)
            Finally
                ' Unloaded in Finally, so a failing body still releases the domain.
                AppDomain.Unload(domain)
            End Try
        End Function

        <Fact>
        Public Sub BaseConfigFormLoadsTheMarkedAssemblysModulesReportsChangesAndSavesThem()
            Dim configFile As String = WriteConfig("Support Mail.Email Server", "before.invalid")
            Try
                ' Unchanged after loading, changed after the edit, and unchanged again once saved.
                Assert.Equal("False|True|False", InDomain(configFile, Function(r) r.EditAndSave("127.0.0.1")))
                Dim saved As String = System.IO.File.ReadAllText(configFile)
                Assert.Contains("key=""Support Mail.Email Server"" value=""127.0.0.1""", saved)
            Finally
                System.IO.File.Delete(configFile)
            End Try
        End Sub

        <Fact>
        Public Sub ResolveLogsListsTheLogsThatExistOnceEach()
            ' Sets up two logs in a temp folder, TestLog.logx and TestLog.1.logx, plus
            ' Installs\<id>\Install.logx under the base directory.
            Dim logFolder As String = Path.Combine(Path.GetTempPath(), "hostui-logs-" & Guid.NewGuid().ToString("N"))
            Dim installId As String = Guid.NewGuid().ToString("N")
            Dim installFolder As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Installs", installId)
            Directory.CreateDirectory(logFolder)
            Directory.CreateDirectory(installFolder)
            System.IO.File.WriteAllText(Path.Combine(logFolder, "TestLog.logx"), String.Empty)
            System.IO.File.WriteAllText(Path.Combine(logFolder, "TestLog.1.logx"), String.Empty)
            System.IO.File.WriteAllText(Path.Combine(installFolder, "Install.logx"), String.Empty)
            ' Two config entries name the same folder, but only the TestLog files exist there.
            Dim configFile As String = WriteConfig("Test Log.Log Folder", logFolder, "Other Log.Log Folder", logFolder)
            Try
                Dim logs As String() = InDomain(configFile, Function(r) r.ResolveLogs())
                Assert.Contains("TestLog=" & Path.Combine(logFolder, "TestLog.logx"), logs)
                ' TestLog.1.logx is not reported as a log of its own.
                Assert.DoesNotContain(logs, Function(l) l.EndsWith("TestLog.1.logx"))
                ' TestLog.logx appears once, even though two config entries point at its folder.
                Assert.Single(logs, Function(l) l.EndsWith("TestLog.logx"))
                ' An install log is named "Install <id>" and given as a full path.
                Assert.Contains("Install " & installId & "=" & Path.GetFullPath(Path.Combine(installFolder, "Install.logx")), logs)
            Finally
                System.IO.File.Delete(configFile)
                Directory.Delete(logFolder, True)
                Directory.Delete(installFolder, True)
                ' Installs is deleted only when empty, so entries that do not belong to this test
                ' stay.
                If Directory.GetFileSystemEntries(Path.GetDirectoryName(installFolder)).Length = 0 Then Directory.Delete(Path.GetDirectoryName(installFolder))
            End Try
        End Sub

        <Fact>
        Public Sub TheServiceStateOnThisMachineReadsNotInstalledWithoutThrowing()
            ' An empty appSettings file: the service state comes from the machine, not from
            ' config.
            Dim configFile As String = WriteConfig()
            Try
                ' HostingExample.exe from the test's output folder serves as the domain's entry
                ' assembly.
                Dim exe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "HostingExample.exe")
                Assert.Equal("False|Stopped|Service: Not Installed", InDomain(configFile, Function(r) r.ReadServiceState(), exe))
            Finally
                System.IO.File.Delete(configFile)
            End Try
        End Sub

    End Class
End Namespace
