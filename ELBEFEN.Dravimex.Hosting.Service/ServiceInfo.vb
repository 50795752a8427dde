' Describes, installs and configures Windows services that run this program's executable, keeping
' their settings under the services registry key. Services are found by comparing the executable
' in each service's ImagePath with the entry assembly's path, and the values read fill the public
' fields. Save either updates an existing key or installs through a transacted installer run in a
' separate AppDomain, then writes registry entries and recovery actions through the service
' control manager. CurrentService caches the first matching service under a lock until
' RefreshCurrentService clears it. ToXml and FromXml carry the name, display name, description and
' start type between instances.
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports Microsoft.Win32
Imports ELBEFEN.Dravimex.Logging
Imports System.Reflection
Imports System.ServiceProcess
Imports System.IO
Imports System.Threading
Imports System.Xml

''' <summary>
''' Instances are either loaded from a registry key, with Exists True, or built empty or from XML,
''' with Exists False, and filled in before Save.
''' </summary>
Public Class ServiceInfo

    ''' <summary>
    ''' Full path of the entry assembly; FindServices matches against it, and SaveEntries and
    ''' SetFailureCommands write it into the command lines, so all three agree.
    ''' </summary>
    Public Shared ReadOnly ServiceExeFilePath As String = New FileInfo(Assembly.GetEntryAssembly.Location).FullName

#Region " Private Class FailureAction "

    ''' <summary>
    ''' One recovery step, made of an action kind and a delay in milliseconds, which
    ''' UpdateServiceConfig writes as two consecutive integers.
    ''' </summary>
    Private Class FailureAction

        Public Sub New()

        End Sub

        Public Sub New(ByVal actionType As RecoverAction, ByVal actionDelay As Integer)

            _type = actionType
            _delay = actionDelay

        End Sub

        Private _type As RecoverAction
        Public Property Type() As RecoverAction
            Get
                Return _type
            End Get
            Set(ByVal value As RecoverAction)
                _type = value
            End Set
        End Property

        Private _delay As Integer
        Public Property Delay() As Integer
            Get
                Return _delay
            End Get
            Set(ByVal value As Integer)
                _delay = value
            End Set
        End Property

    End Class

#End Region

#Region " Private Class InstallerClass "

    ' In order to suppress the creation of an event source, the InstallerClass
    ' needs to be run under a separate AppDomain.  This is because 
    ' the EventLogInstaller always tries to reassert its permissions
    ' when installing.  If the app has no UI permissions, then the EventLogInstaller
    ' will fail.

    Private Class InstallerClass
        Inherits MarshalByRefObject

        ''' <summary>
        ''' Builds the single command-line argument that the entry assembly receives when
        ''' CreateInstallerClass executes it inside the new domain.
        ''' </summary>
        Private Shared Function GetInstallerAppDomainArgs() As String()
            Dim args(0) As String
            args(0) = "/run:service_install"
            Return args
        End Function

        ''' <summary>
        ''' Builds an AppDomain with the same application base and configuration file as the current
        ''' one, or with the base directory when setup information is absent. It grants the current
        ''' application's default grant set or, failing that, unrestricted permissions. The entry
        ''' assembly is executed there first, and then an InstallerClass is created in that domain.
        ''' newDomain is assigned before either step runs, so the caller can unload it even when one
        ''' of them throws.
        ''' </summary>
        Public Shared Function CreateInstallerClass( _
          ByRef newDomain As AppDomain) As InstallerClass

            Dim setup As New AppDomainSetup
            If AppDomain.CurrentDomain.SetupInformation IsNot Nothing Then
                setup.ApplicationBase = AppDomain.CurrentDomain.SetupInformation.ApplicationBase
                setup.ConfigurationFile = AppDomain.CurrentDomain.SetupInformation.ConfigurationFile
            Else
                setup.ApplicationBase = AppDomain.CurrentDomain.BaseDirectory
            End If

            Dim security As System.Security.PermissionSet = Nothing
            If AppDomain.CurrentDomain.ApplicationTrust IsNot Nothing AndAlso _
                AppDomain.CurrentDomain.ApplicationTrust.DefaultGrantSet IsNot Nothing Then
                security = AppDomain.CurrentDomain.ApplicationTrust.DefaultGrantSet.PermissionSet
            End If
            If security Is Nothing Then
                security = New System.Security.PermissionSet(System.Security.Permissions.PermissionState.Unrestricted)
            End If
            newDomain = AppDomain.CreateDomain("Installer", AppDomain.CurrentDomain.Evidence, setup, security, Nothing)
            newDomain.ExecuteAssembly(Assembly.GetEntryAssembly.Location, Nothing, GetInstallerAppDomainArgs)
            Dim classType As Type = GetType(InstallerClass)
            ' Because the class derives from MarshalByRefObject, this yields a cross-domain proxy,
            ' so Install and Uninstall execute inside the new domain.
            Dim obj As InstallerClass = DirectCast(newDomain.CreateInstanceAndUnwrap(classType.Assembly.FullName, classType.FullName), InstallerClass)
            Return obj
        End Function

        Public Sub Install(ByVal serviceName As String, ByVal displayName As String, _
          ByVal description As String)

            DoInstallTask(True, serviceName, displayName, description)

        End Sub

        Public Sub Uninstall(ByVal serviceName As String, ByVal displayName As String, _
          ByVal description As String)

            DoInstallTask(False, serviceName, displayName, description)

        End Sub

        ''' <summary>
        ''' Wraps an AssemblyInstaller for the executing assembly in a TransactedInstaller, so a
        ''' failed install is rolled back. The process and service installers are added explicitly,
        ''' running under LocalSystem. With install True it installs using a new saved-state table;
        ''' with False it uninstalls.
        ''' </summary>
        Private Sub DoInstallTask(ByVal install As Boolean, ByVal serviceName As String, ByVal displayName As String, _
          ByVal description As String)

            Dim installers As New System.Configuration.Install.TransactedInstaller
            Dim assInstaller As New System.Configuration.Install.AssemblyInstaller(System.Reflection.Assembly.GetExecutingAssembly, New String() {})
            installers.Installers.Add(assInstaller)

            Dim processInstaller As New System.ServiceProcess.ServiceProcessInstaller
            Dim serviceInstaller As New System.ServiceProcess.ServiceInstaller

            ' LocalSystem needs no credentials, so Username and Password are cleared.
            processInstaller.Account = System.ServiceProcess.ServiceAccount.LocalSystem
            processInstaller.Password = Nothing
            processInstaller.Username = Nothing

            serviceInstaller.ServiceName = serviceName
            serviceInstaller.DisplayName = displayName
            serviceInstaller.Description = description

            ' Don't need the event log installer since we have our own log
            ' system, and all that we need is the EventLogPermission to 
            ' write to the Application event log when errors happen.
            ' The EventLogInstaller would want to create an event source each
            ' time, but that requires elevated permissions.

            assInstaller.Installers.AddRange(New System.Configuration.Install.Installer() {processInstaller, serviceInstaller})

            ' An install context with no log file path and no command-line parameters.
            installers.Context = New System.Configuration.Install.InstallContext(Nothing, New String() {})

            If install Then
                Dim savedState As System.Collections.IDictionary = New Hashtable
                installers.Install(savedState)
            Else
                installers.Uninstall(Nothing)
            End If

        End Sub

        ''' <summary>
        ''' Returning Nothing gives the cross-domain proxy an unlimited lease, so the remote object
        ''' is not collected while an install is still running.
        ''' </summary>
        Public Overrides Function InitializeLifetimeService() As Object
            Return Nothing
        End Function

    End Class

#End Region

#Region " Find Services "

    Public Shared Function FindServices() As ServiceInfo()
        Return FindServices(ServiceExeFilePath)
    End Function

    ''' <summary>
    ''' Walks every subkey of the services key and keeps those whose ImagePath executable resolves
    ''' to exeFilePath, ignoring case. A subkey that cannot be opened or read is skipped by the
    ''' empty Catch. When the services key itself cannot be opened, the result is an empty array.
    ''' </summary>
    Public Shared Function FindServices(ByVal exeFilePath As String) As ServiceInfo()
        Dim services As New Generic.List(Of ServiceInfo)
        Using keyServices As RegistryKey = Registry.LocalMachine.OpenSubKey("System\CurrentControlSet\Services")
            If keyServices Is Nothing Then
                Return services.ToArray
            End If
            Dim keySvc As RegistryKey
            For Each svcName As String In keyServices.GetSubKeyNames
                Try
                    ' IsConfigedService opens the subkey and returns it through keySvc. A matching
                    ' service is built straight from that open key, and the key is closed
                    ' afterwards whether or not it matched.
                    If IsConfigedService(keyServices, svcName, exeFilePath, keySvc) Then
                        services.Add(New ServiceInfo(svcName, keySvc))
                    End If
                    keySvc.Close()
                Catch
                    ' eat it...service is inaccessible, or someone deleted it out from
                    ' under us
                End Try
            Next
        End Using
        Return services.ToArray
    End Function

#End Region

#Region " CurrentService "

    Private Shared _currentService As ServiceInfo
    Private Shared _serviceLock As New Object

    ''' <summary>
    ''' Double-checked locking: the outer test skips the lock once a service is cached, and the
    ''' inner test stops two threads that waited on the lock from both scanning. When no service
    ''' matches, the field stays Nothing and every read scans the registry again. With several
    ''' matches, the first in registry enumeration order wins.
    ''' </summary>
    Public Shared ReadOnly Property CurrentService() As ServiceInfo
        Get
            If _currentService Is Nothing Then
                SyncLock _serviceLock
                    If _currentService Is Nothing Then
                        Dim services() As ServiceInfo = FindServices()
                        If services.Length >= 1 Then
                            Interlocked.Exchange(_currentService, services(0))
                        End If
                    End If
                End SyncLock
            End If
            Return _currentService
        End Get
    End Property

    ''' <summary>
    ''' Clears the cache under the same lock, so the next CurrentService read rescans the registry
    ''' and picks up a service that has been installed or removed since.
    ''' </summary>
    Public Shared Sub RefreshCurrentService()
        SyncLock _serviceLock
            Interlocked.Exchange(_currentService, Nothing)
        End SyncLock
    End Sub

#End Region

#Region " Find matching service key name "

    ''' <summary>
    ''' Strips the arguments from the command string, then compares the full path of the existing
    ''' file with exeFilePath, ignoring case. A path that parses empty, names no existing file, or
    ''' makes any step throw yields False. exeFilePath must already be a full path, since only the
    ''' registry side is normalized.
    ''' </summary>
    Friend Shared Function IsMatchingImagePath(ByVal imagePath As String, ByVal exeFilePath As String) As Boolean
        Try
            Dim path As String = ServiceInfo.ParseCommandString(imagePath)
            If Not String.IsNullOrEmpty(path) AndAlso IO.File.Exists(path) Then
                If exeFilePath.Equals(New IO.FileInfo(path).FullName, StringComparison.OrdinalIgnoreCase) Then
                    Return True
                End If
            End If
        Catch
        End Try
        Return False
    End Function

    Public Shared Function IsConfigedService(ByVal key As RegistryKey, ByVal serviceName As String, ByRef serviceKey As RegistryKey) As Boolean
        Return IsConfigedService(key, serviceName, ServiceExeFilePath, serviceKey)
    End Function

    ''' <summary>
    ''' Opens the named subkey read-only and hands it back through serviceKey even when it does not
    ''' match, so the caller must close it. A missing ImagePath reads as an empty string and never
    ''' matches.
    ''' </summary>
    Public Shared Function IsConfigedService(ByVal key As RegistryKey, ByVal serviceName As String, ByVal exeFilePath As String, ByRef serviceKey As RegistryKey) As Boolean
        serviceKey = key.OpenSubKey(serviceName)
        If IsMatchingImagePath(TryCast(serviceKey.GetValue("ImagePath", String.Empty), String), exeFilePath) Then
            Return True
        End If
        Return False
    End Function

#End Region

#Region " Parse Command String "

    ''' <summary>
    ''' Extracts the executable part of a service command line. With a leading quote it returns the
    ''' text up to the next quote, so "\"Host.exe\" /run:service" gives Host.exe; with no closing
    ''' quote it returns an empty string. Unquoted input is cut at the first hyphen and trimmed, so
    ''' "Host.exe -x" gives Host.exe; text with no hyphen comes back whole, arguments included.
    ''' </summary>
    Public Shared Function ParseCommandString(ByVal value As String) As String
        If value Is Nothing Then
            Return Nothing
        End If
        Dim index As Integer
        If value.StartsWith(""""c) Then
            index = value.IndexOf(""""c, 1)
            If index <> -1 Then
                Return value.Substring(1, index - 1)
            End If
            Return String.Empty
        End If
        index = value.IndexOf("-"c)
        If index <> -1 Then
            Return value.Substring(0, index).Trim
        End If
        Return value
    End Function

#End Region

#Region " GetNewServiceName "

    ''' <summary>
    ''' Collects all existing service names case-insensitively, then returns defaultServiceName
    ''' unchanged when that name is free and numbering is not forced. Otherwise it tries the
    ''' suffixes 002 to 999 in order: for "Host", with Host and Host002 taken, it returns Host003
    ''' and sets appendage to "003". appendage is left untouched when the plain name is returned. An
    ''' ApplicationException is thrown when all 998 suffixes are taken.
    ''' </summary>
    Public Shared Function GetNewServiceName(ByVal defaultServiceName As String, _
      ByVal alwaysAppendNumber As Boolean, ByRef appendage As String) As String

        Dim serviceNameList As New SortedList(Of String, String) _
          (StringComparer.OrdinalIgnoreCase)

        Using keySvc As RegistryKey = Registry.LocalMachine.OpenSubKey _
          ("System\CurrentControlSet\Services")
            If keySvc IsNot Nothing Then
                For Each subKeyName As String In keySvc.GetSubKeyNames
                    ' SortedList.Add throws on a key that is already present under the
                    ' case-insensitive comparer, so names are checked before adding.
                    If Not serviceNameList.ContainsKey(subKeyName) Then
                        serviceNameList.Add(subKeyName, subKeyName)
                    End If
                Next
            End If
        End Using

        If Not alwaysAppendNumber AndAlso Not serviceNameList.ContainsKey(defaultServiceName) Then
            Return defaultServiceName
        End If

        For i As Integer = 2 To 999
            appendage = String.Format("{0:000}", i)
            Dim svcName As String = String.Concat(defaultServiceName, appendage)
            If Not serviceNameList.ContainsKey(svcName) Then
                Return svcName
            End If
        Next

        Throw New ApplicationException("Unable to create a unique service name.")

    End Function

#End Region

#Region " Win32 "

    ''' <summary>
    ''' The values match the service's Start registry value as LoadValuesFromKey reads it and
    ''' SaveEntries writes it; any other stored value maps to Other, which SaveEntries never writes.
    ''' </summary>
    Public Enum StartupTypes As Integer
        Manual = 3
        Automatic = 2
        Other = -1
    End Enum

    ''' <summary>
    ''' Cast to Integer and written as the action type into the array given to ChangeServiceConfig2;
    ''' a Reboot entry also makes UpdateServiceConfig enable the shutdown privilege.
    ''' </summary>
    Private Enum RecoverAction
        None = 0
        Restart = 1
        Reboot = 2
        RunCommand = 3
    End Enum

    Private Const SC_MANAGER_ALL_ACCESS As Integer = 983103

    Private Const SERVICE_ALL_ACCESS As Integer = 983551
    Private Const SERVICE_CONFIG_DESCRIPTION As Integer = 1
    Private Const SERVICE_CONFIG_FAILURE_ACTIONS As Integer = 2
    ' Win32 error code
    Private Const ERROR_ACCESS_DENIED As Integer = 5

    Private Const SERVICE_NO_CHANGE As Integer = -1

    ''' <summary>
    ''' Laid out sequentially to mirror the native structure that ChangeServiceFailureActions passes
    ''' by reference; lpsaActions points at unmanaged memory holding cActions pairs of type and
    ''' delay.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure SERVICE_FAILURE_ACTIONS
        Public dwResetPeriod As Integer
        Public lpRebootMsg As String
        Public lpCommand As String
        Public cActions As Integer
        Public lpsaActions As IntPtr
    End Structure

    <StructLayout(LayoutKind.Sequential)> _
    Public Structure SERVICE_DESCRIPTION
        Public lpDescription As String
    End Structure

    'Privilege-related definitions
    Private Const TOKEN_ADJUST_PRIVILEGES As Integer = 32
    Private Const TOKEN_QUERY As Integer = 8
    Private Const SE_PRIVILEGE_ENABLED As Integer = 2
    Private Const SE_SHUTDOWN_NAME As String = "SeShutdownPrivilege"
    ''' <summary>
    ''' Pack 1 places the single LUID_AND_ATTRIBUTES directly after PrivilegeCount, which matches
    ''' the one privilege that GrantShutdownPrivilege sets.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)> _
    Public Structure TOKEN_PRIVILEGES
        Public PrivilegeCount As Integer
        Public Privileges As LUID_AND_ATTRIBUTES
    End Structure
    Public Structure LUID_AND_ATTRIBUTES
        Public Luid As Long
        Public Attributes As Integer
    End Structure

    <DllImport("advapi32.dll", EntryPoint:="OpenSCManager")> _
    Public Shared Function OpenSCManager( _
      ByVal lpMachineName As String, _
      ByVal lpDatabaseName As String, _
      ByVal dwDesiredAccess As Integer) As IntPtr
    End Function

    <DllImport("advapi32.dll", EntryPoint:="OpenService")> _
    Public Shared Function OpenService( _
      ByVal hSCManager As IntPtr, _
      ByVal lpServiceName As String, _
      ByVal dwDesiredAccess As Integer) As IntPtr
    End Function

    <DllImport("advapi32.dll", EntryPoint:="LockServiceDatabase")> _
    Public Shared Function LockServiceDatabase( _
      ByVal hSCManager As IntPtr) As IntPtr
    End Function

    ''' <summary>
    ''' SetLastError is True, so UpdateServiceConfig can read the failure code through
    ''' Marshal.GetLastWin32Error.
    ''' </summary>
    <DllImport("advapi32.dll", EntryPoint:="ChangeServiceConfig2", SetLastError:=True)> _
    Public Shared Function ChangeServiceFailureActions( _
      ByVal hService As IntPtr, _
      ByVal dwInfoLevel As Integer, _
      <MarshalAs(UnmanagedType.Struct)> ByRef lpInfo As SERVICE_FAILURE_ACTIONS) As Boolean
    End Function

    ''' <summary>
    ''' The same native function, bound a second time with a description structure; dwInfoLevel
    ''' decides which structure it reads.
    ''' </summary>
    <DllImport("advapi32.dll", EntryPoint:="ChangeServiceConfig2")> _
    Public Shared Function ChangeServiceDescription( _
      ByVal hService As IntPtr, _
      ByVal dwInfoLevel As Integer, _
      <MarshalAs(UnmanagedType.Struct)> ByRef lpInfo As SERVICE_DESCRIPTION) As Boolean
    End Function

    <DllImport("advapi32.dll", EntryPoint:="CloseServiceHandle")> _
    Public Shared Function CloseServiceHandle( _
      ByVal hSCObject As IntPtr) As Boolean
    End Function

    <DllImport("advapi32.dll", EntryPoint:="UnlockServiceDatabase")> _
    Public Shared Function UnlockServiceDatabase( _
      ByVal hSCManager As IntPtr) As Boolean
    End Function

    <DllImport("kernel32.dll", EntryPoint:="GetLastError")> _
    Public Shared Function GetLastError() As Integer
    End Function

    ''' <summary>
    ''' SetLastError is needed because GrantShutdownPrivilege judges success by the last Win32
    ''' error.
    ''' </summary>
    <DllImport("advapi32.dll", EntryPoint:="AdjustTokenPrivileges", SetLastError:=True)> _
    Public Shared Function AdjustTokenPrivileges( _
      ByVal TokenHandle As IntPtr, _
      ByVal DisableAllPrivileges As Boolean, _
      <MarshalAs(UnmanagedType.Struct)> ByRef NewState As TOKEN_PRIVILEGES, _
      ByVal BufferLength As Integer, _
      ByVal PreviousState As IntPtr, _
      ByRef ReturnLength As Integer) As Boolean
    End Function

    <DllImport("advapi32.dll", EntryPoint:="LookupPrivilegeValue")> _
    Public Shared Function LookupPrivilegeValue( _
      ByVal lpSystemName As String, _
      ByVal lpName As String, _
      ByRef lpLuid As Long) As Boolean
    End Function

    <DllImport("advapi32.dll", EntryPoint:="OpenProcessToken")> _
    Public Shared Function OpenProcessToken( _
      ByVal ProcessHandle As IntPtr, _
      ByVal DesiredAccess As Integer, _
      ByRef TokenHandle As IntPtr) As Boolean
    End Function

    <DllImport("kernel32.dll", EntryPoint:="GetCurrentProcess")> _
    Public Shared Function GetCurrentProcess() As IntPtr
    End Function

    <DllImport("kernel32.dll", EntryPoint:="CloseHandle")> _
    Public Shared Function CloseHandle( _
      ByVal hndl As IntPtr) As Boolean
    End Function

#End Region

#Region " New "

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Loads the named service's settings when its registry key opens. Otherwise the instance keeps
    ''' its defaults with Exists False, ready for Save to install it. OpenServiceKey opens the key
    ''' for writing, so even reading needs write access to the key.
    ''' </summary>
    Public Sub New(ByVal serviceName As String)
        Me.ServiceName = serviceName
        Using key As RegistryKey = OpenServiceKey()
            If key IsNot Nothing Then
                LoadValuesFromKey(key)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Used by FindServices with a key it already holds open; this constructor does not close the
    ''' key.
    ''' </summary>
    Private Sub New(ByVal serviceName As String, ByVal key As RegistryKey)
        Me.ServiceName = serviceName
        LoadValuesFromKey(key)
    End Sub

#End Region

#Region " Save "

    ''' <summary>
    ''' Both names must be set. An existing service has its registry entries rewritten in place. A
    ''' new one must not already have a key; it is then installed, marked as existing, and its
    ''' entries and recovery actions are written. Install must come first, because
    ''' SetFailureCommands opens the service through the service control manager.
    ''' </summary>
    Public Sub Save()

        If String.IsNullOrEmpty(ServiceName) Then
            Throw New ApplicationException("Service Name not specified.")
        End If

        If String.IsNullOrEmpty(DisplayName) Then
            Throw New ApplicationException("Display Name not specified.")
        End If

        ' Exists reflects the state when this object was loaded or last saved, so a key removed
        ' since then surfaces as the "deleted" exception below.
        If Me.Exists Then

            Using key As RegistryKey = OpenServiceKey()
                If key Is Nothing Then
                    Throw New ApplicationException("The service has been deleted.")
                End If
                SaveEntries(key)
            End Using

        Else

            Dim key As RegistryKey = OpenServiceKey()
            If key IsNot Nothing Then
                key.Close()
                Throw New ApplicationException("A service with this name already exists.")
            End If
            ' Only Windows has the service control manager; elsewhere nothing is installed or written.
            If Environment.OSVersion.Platform <> PlatformID.Win32NT Then Throw New ApplicationException("Failed to Open Service Control Manager")

            Install()
            Exists = True

            ' CreateSubKey opens, with write access, the key the installer has just created, and
            ' creates it if it is absent.
            key = Registry.LocalMachine.CreateSubKey("System\CurrentControlSet\Services\" & ServiceName)
            Using key
                SaveEntries(key)
                ' Recovery actions are set only on first install; saving an existing service
                ' leaves them as they are.
                SetFailureCommands()
            End Using

        End If

    End Sub

#End Region

#Region " Remove Service "

    ''' <summary>
    ''' Uninstalls through the same separate-domain installer; Exists is cleared only when the
    ''' uninstall did not throw.
    ''' </summary>
    Public Sub Remove()
        DoInstaller(False)
        Exists = False
    End Sub

#End Region

#Region " Open Service Registry Key "

    ''' <summary>
    ''' Opens the key writable, returning Nothing when the service key does not exist.
    ''' </summary>
    Private Function OpenServiceKey() As RegistryKey
        Return Registry.LocalMachine.OpenSubKey("System\CurrentControlSet\Services\" & ServiceName, True)
    End Function

#End Region

#Region " Install "

    Private Sub Install()
        DoInstaller(True)
    End Sub

#End Region

#Region " Do Install/Uninstall "

    ''' <summary>
    ''' The installer domain is unloaded in Finally whether installation succeeded or threw, as long
    ''' as CreateInstallerClass got as far as creating it. Uninstall also passes the display name
    ''' and description, because both directions use the same installer setup.
    ''' </summary>
    Private Sub DoInstaller(ByVal install As Boolean)

        Dim newDomain As AppDomain = Nothing

        Try

            Dim installer As InstallerClass = InstallerClass.CreateInstallerClass(newDomain)

            If install Then
                installer.Install(ServiceName, DisplayName, Description)
            Else
                installer.Uninstall(ServiceName, DisplayName, Description)
            End If

            installer = Nothing

        Finally

            If newDomain IsNot Nothing Then
                AppDomain.Unload(newDomain)
            End If

        End Try

    End Sub

#End Region

#Region " LastRestartAlertEmail "

    ''' <summary>
    ''' Requires Exists, otherwise it throws InvalidOperationException. The date is stored as a
    ''' string in the current culture's format and parsed back the same way; a missing or unparsable
    ''' value reads as Nothing, which is the default Date.
    ''' </summary>
    Public Property LastRestartAlertEmail() As Date
        Get
            If Not Exists Then
                Throw New InvalidOperationException
            End If
            Using key As RegistryKey = OpenServiceKey()
                Dim s As String = DirectCast(key.GetValue("Dravimex_LastRestartAlertEmail", String.Empty), String)
                Dim result As Date
                If Not String.IsNullOrEmpty(s) AndAlso Date.TryParse(s, result) Then
                    Return result
                End If
                Return Nothing
            End Using
        End Get
        Set(ByVal value As Date)
            If Not Exists Then
                Throw New InvalidOperationException
            End If
            Using key As RegistryKey = OpenServiceKey()
                key.SetValue("Dravimex_LastRestartAlertEmail", value.ToString)
            End Using
        End Set
    End Property

#End Region

#Region " LoadValuesFromKey "

    ''' <summary>
    ''' Reading from a key marks the instance as existing. A missing Start value defaults to 0,
    ''' which, like any value other than 2 or 3, becomes Other. DirectCast throws if DisplayName,
    ''' Description or ImagePath is stored with a non-string type.
    ''' </summary>
    Private Sub LoadValuesFromKey(ByVal key As RegistryKey)
        Exists = True
        DisplayName = DirectCast(key.GetValue("DisplayName", String.Empty), String)
        Description = DirectCast(key.GetValue("Description", String.Empty), String)
        _imagePath = DirectCast(key.GetValue("ImagePath", String.Empty), String)
        Dim svcType As Integer = DirectCast(key.GetValue("Start", 0), Integer)
        If svcType = StartupTypes.Manual OrElse svcType = StartupTypes.Automatic Then
            StartType = CType(svcType, StartupTypes)
        Else
            StartType = StartupTypes.Other
        End If
    End Sub

#End Region

#Region " SaveEntries "

    ''' <summary>
    ''' ImagePath is always rewritten to point at this executable with "/run:service", which is what
    ''' FindServices later matches. An empty description deletes the value instead of storing an
    ''' empty string, and StartType Other leaves Start as it is.
    ''' </summary>
    Private Sub SaveEntries(ByVal key As RegistryKey)
        key.SetValue("DisplayName", DisplayName)
        ' ParseCommandString relies on the quotes around the path to split off the arguments.
        SaveRegEntry(key, "ImagePath", String.Format("""{0}"" {1}{2}", ServiceExeFilePath, "/run:", "service"))
        SaveRegEntry(key, "Description", Description)
        If StartType = StartupTypes.Manual OrElse StartType = StartupTypes.Automatic Then
            key.SetValue("Start", CInt(StartType), RegistryValueKind.DWord)
        End If
    End Sub

#End Region

#Region " Xml "

    ''' <summary>
    ''' With no XmlResolver, no external DTD or entity is fetched while loading. The root must
    ''' be Dravimex.ServiceInfo. Missing elements become empty strings, and a missing or unknown
    ''' StartType keeps the default Automatic. Exists is False, so Save installs.
    ''' </summary>
    Public Shared Function FromXml(ByVal xml As String) As ServiceInfo
        Dim doc As New XmlDocument
        doc.XmlResolver = Nothing
        doc.LoadXml(xml)
        If doc.DocumentElement.Name <> "Dravimex.ServiceInfo" Then
            Throw New ApplicationException("Xml is not valid.")
        End If
        Dim info As New ServiceInfo
        info.Exists = False
        info.ServiceName = GetChildElementValue(doc.DocumentElement, "ServiceName")
        info.DisplayName = GetChildElementValue(doc.DocumentElement, "DisplayName")
        info.Description = GetChildElementValue(doc.DocumentElement, "Description")
        Try
            ' Enum.Parse also accepts a numeric string, so "3" yields Manual, and a number outside
            ' the enum is kept as is.
            info.StartType = DirectCast([Enum].Parse(GetType(StartupTypes), GetChildElementValue(doc.DocumentElement, "StartType"), True), StartupTypes)
        Catch
        End Try
        Return info
    End Function

    ''' <summary>
    ''' Writes the four settings as child elements of a Dravimex.ServiceInfo root, with StartType by
    ''' name, in the shape that FromXml reads back; Exists and the image path are not included.
    ''' </summary>
    Public Function ToXml() As String
        Dim doc As New XmlDocument
        Dim rootElement As XmlElement = doc.CreateElement("Dravimex.ServiceInfo")
        doc.AppendChild(rootElement)
        AddElementValue(rootElement, "ServiceName", Me.ServiceName)
        AddElementValue(rootElement, "DisplayName", Me.DisplayName)
        AddElementValue(rootElement, "Description", Me.Description)
        AddElementValue(rootElement, "StartType", Me.StartType.ToString)
        Return doc.OuterXml
    End Function

    ''' <summary>
    ''' Setting InnerText escapes markup characters, so any description text survives the round
    ''' trip.
    ''' </summary>
    Private Shared Sub AddElementValue(ByVal parentElement As XmlElement, ByVal name As String, ByVal value As String)
        Dim el As XmlElement = parentElement.OwnerDocument.CreateElement(name)
        el.InnerText = value
        parentElement.AppendChild(el)
    End Sub

    ''' <summary>
    ''' SelectSingleNode treats name as an XPath relative to the parent, so only direct child
    ''' elements with that name are found, and the first one wins.
    ''' </summary>
    Private Shared Function GetChildElementValue(ByVal parentElement As XmlElement, ByVal name As String) As String
        Dim el As XmlElement = TryCast(parentElement.SelectSingleNode(name), XmlElement)
        If el IsNot Nothing Then
            Return el.InnerText
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Returns False when the element is missing or empty, or when its text is neither "true" nor
    ''' "false" in any letter case.
    ''' </summary>
    Private Shared Function GetChildElementBooleanValue(ByVal parentElement As XmlElement, ByVal name As String) As Boolean
        Dim s As String = GetChildElementValue(parentElement, name)
        Dim result As Boolean
        If Not String.IsNullOrEmpty(s) AndAlso Boolean.TryParse(s, result) Then
            Return result
        End If
        Return False
    End Function

#End Region

#Region " SaveRegEntry "

    ''' <summary>
    ''' An empty or Nothing value removes the registry value; passing False stops DeleteValue from
    ''' throwing when the value is already absent.
    ''' </summary>
    Private Shared Sub SaveRegEntry(ByVal key As RegistryKey, ByVal name As String, ByVal value As String)
        If String.IsNullOrEmpty(value) Then
            key.DeleteValue(name, False)
        Else
            key.SetValue(name, value)
        End If
    End Sub

#End Region

#Region " Fields "

    ''' <summary>
    ''' Save branches on Exists. LoadValuesFromKey and a Save that installs set it to True.
    ''' </summary>
    Public Exists As Boolean
    Public ServiceName As String = String.Empty
    Public DisplayName As String = String.Empty
    Public Description As String = String.Empty
    ''' <summary>
    ''' Filled only by LoadValuesFromKey, so it is Nothing for instances built without a key.
    ''' </summary>
    Private _imagePath As String
    Public StartType As StartupTypes = StartupTypes.Automatic
    ''' <summary>
    ''' Created lazily by the ServiceController property with the ServiceName current at first use;
    ''' a later change of ServiceName does not replace it.
    ''' </summary>
    Private _controller As ServiceController

#End Region

#Region " ServiceController "

    Public ReadOnly Property ServiceController() As ServiceController
        Get
            If _controller Is Nothing Then
                _controller = New ServiceController(Me.ServiceName)
            End If
            Return _controller
        End Get
    End Property

    ''' <summary>
    ''' Asks the cached controller for the service's current status.
    ''' </summary>
    Public ReadOnly Property Status() As ServiceControllerStatus
        Get
            Return ServiceController.Status
        End Get
    End Property

#End Region

#Region " ImagePath "

    Public ReadOnly Property ImagePath() As String
        Get
            Return _imagePath
        End Get
    End Property

#End Region

#Region " SetFailureCommands "

    ''' <summary>
    ''' Configures three recovery steps, each running this executable with "/run:restart" 2000 ms
    ''' after a failure; the service control manager replaces %1% with the failure count.
    ''' </summary>
    Public Sub SetFailureCommands()

        Dim actions As New List(Of FailureAction)
        actions.Add(New FailureAction(RecoverAction.RunCommand, 2000))
        actions.Add(New FailureAction(RecoverAction.RunCommand, 2000))
        actions.Add(New FailureAction(RecoverAction.RunCommand, 2000))

        Dim cmd As String = String.Format("""{0}"" {1}{2} /fail=%1%", ServiceExeFilePath, "/run:", "restart")

        UpdateServiceConfig(actions.ToArray, cmd)

    End Sub

    ''' <summary>
    ''' Opens the service control manager, locks its database and opens the service. It then copies
    ''' the actions into unmanaged memory as consecutive type/delay integers and applies them
    ''' together with the failure command and a reset period; three actions need 6 integers, or 24
    ''' bytes. Only an access-denied error turns a failed change into an exception. All handles and
    ''' the buffer are released in Finally, including on the early return when the shutdown
    ''' privilege is not obtained.
    ''' </summary>
    Private Sub UpdateServiceConfig(ByVal failureActions() As FailureAction, _
      ByVal failureCommand As String)

        Dim actionCount As Integer = failureActions.Length

        Dim hSCManager As IntPtr = IntPtr.Zero
        Dim hService As IntPtr = IntPtr.Zero
        Dim pActions As IntPtr = IntPtr.Zero
        Dim hLock As IntPtr = IntPtr.Zero
        Dim haveShutdown As Boolean = False

        Try

            ' Open a handle to the SCM database. 
            hSCManager = OpenSCManager(Nothing, _
              Nothing, _
              SC_MANAGER_ALL_ACCESS)

            ' The handle is compared as Int32, and any value not above zero counts as failure.
            If hSCManager.ToInt32 <= 0 Then
                Throw New ApplicationException("Failed to Open Service Control Manager")
            End If

            ' Holding the database lock keeps other configuration changes out while the failure
            ' actions are written.
            hLock = LockServiceDatabase(hSCManager)
            If hLock.ToInt32 <= 0 Then
                Throw New ApplicationException("Failed to Lock Service Database for Write")
            End If

            ' Open a handle to the service. 
            hService = OpenService(hSCManager, _
              ServiceName, _
              SERVICE_ALL_ACCESS)

            If hService.ToInt32 <= 0 Then
                Throw New ApplicationException("Failed to Open Service ")
            End If

            ' Start our actions array
            Dim arrActions(actionCount * 2 - 1) As Integer
            Dim actionIndex As Integer = 0
            Dim requiresShutdownPrivilege As Boolean = False

            For Each action As FailureAction In failureActions
                arrActions(actionIndex) = CInt(action.Type)
                actionIndex += 1
                arrActions(actionIndex) = action.Delay
                actionIndex += 1
                If action.Type = RecoverAction.Reboot Then
                    requiresShutdownPrivilege = True
                End If
            Next

            ' Grant the shutdown privilege if we have a reboot action in our array
            If requiresShutdownPrivilege Then
                haveShutdown = GrantShutdownPrivilege()
                If Not haveShutdown Then
                    Return
                End If
            End If

            ' Allocate the memory for the array of actions.
            pActions = Marshal.AllocHGlobal(actionCount * 8)

            ' Copy from our managed-code action array to the block of memory that 
            ' we allocated in unmanaged code.
            Marshal.Copy(arrActions, 0, pActions, actionCount * 2)

            ' Define our structure
            Dim sfa As New SERVICE_FAILURE_ACTIONS
            With sfa
                .cActions = actionCount
                .dwResetPeriod = 604800 ' 7 days for this ResetPeriod (days*hrs*mins*secs)
                .lpCommand = failureCommand
                .lpRebootMsg = String.Empty
                .lpsaActions = pActions
            End With

            ' Change the service recovery settings.
            ' Note that this function wants a pointer (to a SERVICE_FAILURE_ACTIONS struct).
            haveShutdown = ChangeServiceFailureActions(hService, _
              SERVICE_CONFIG_FAILURE_ACTIONS, _
              sfa)

            ' haveShutdown is reused here to hold the result of the configuration call.
            If Not haveShutdown Then
                Dim retval As Integer = Marshal.GetLastWin32Error()

                If retval = ERROR_ACCESS_DENIED Then
                    Throw New Exception("Access Denied while setting Failure Actions")
                End If

            End If

            ' Free the memory that we allocated.
            Marshal.FreeHGlobal(pActions)
            pActions = IntPtr.Zero

        Finally

            If hSCManager <> IntPtr.Zero Then

                ' The database lock is released before the manager handle it belongs to is closed.
                If hLock <> IntPtr.Zero Then
                    UnlockServiceDatabase(hLock)
                    hLock = IntPtr.Zero
                End If

                CloseServiceHandle(hSCManager)
                hSCManager = IntPtr.Zero

            End If

            If hService <> IntPtr.Zero Then
                CloseServiceHandle(hService)
                hService = IntPtr.Zero
            End If

            ' Frees the buffer only when an exception skipped the explicit free above.
            If pActions <> IntPtr.Zero Then
                Marshal.FreeHGlobal(pActions)
                pActions = IntPtr.Zero
            End If

        End Try

    End Sub

#End Region

#Region " GrantShutdownPrivilege "

    ''' <summary>
    ''' Opens the current process token with adjust and query rights, looks up the shutdown
    ''' privilege's LUID and enables that one privilege. Returns False when the token cannot be
    ''' opened. Success is judged by the last Win32 error rather than by the call's result, so a
    ''' call that reports any error throws. The token handle is closed in Finally.
    ''' </summary>
    Private Function GrantShutdownPrivilege() As Boolean

        Dim haveShutdown As Boolean = False
        Dim hCurrentUser As IntPtr = IntPtr.Zero
        Dim hCurrentProcess As IntPtr = IntPtr.Zero

        Dim tokenPriv As New TOKEN_PRIVILEGES
        Dim luid As Long = 0
        Dim returnLength As Integer = 0

        Try

            ' GetCurrentProcess returns a pseudo-handle, so only the token handle needs closing.
            hCurrentProcess = GetCurrentProcess()

            ' Open the process token
            ' TOKEN_ADJUST_PRIVILEGES + TOKEN_QUERY
            Dim opened As Boolean = OpenProcessToken( _
              hCurrentProcess, _
              TOKEN_ADJUST_PRIVILEGES Or TOKEN_QUERY, _
              hCurrentUser)

            ' If we get a valid token
            If Not opened Then
                Return haveShutdown
            End If

            ' Get the LUID for shutdown privilege.
            LookupPrivilegeValue(Nothing, SE_SHUTDOWN_NAME, luid)

            tokenPriv.PrivilegeCount = 1
            tokenPriv.Privileges.Luid = luid
            tokenPriv.Privileges.Attributes = SE_PRIVILEGE_ENABLED

            ' Adjust Token privileges
            opened = AdjustTokenPrivileges( _
              hCurrentUser, _
              False, _
              tokenPriv, _
              0, _
              IntPtr.Zero, _
              returnLength)

            ' If the call succeeded, an error value of zero is present
            If Marshal.GetLastWin32Error() <> 0 Then
                Throw New Exception("Failed to grant shutdown privilege")
            End If

            haveShutdown = True

        Finally

            If hCurrentUser <> IntPtr.Zero Then
                CloseHandle(hCurrentUser)
            End If

        End Try

        Return haveShutdown

    End Function

#End Region

End Class
