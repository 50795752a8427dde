' Runs an update install in three processes, so that no running program has to overwrite its own
' executable. InitiateInstall unpacks the package into a temporary folder and starts the main
' service executable from there with /run:install. That copy runs PerformInstall: it stops the
' services, puts a hold file in place, deletes the old executable, unpacks into the target folder
' and starts the new executable with /run:install_finalize. FinalizeInstall then reruns the
' entries in their final location, removes the hold file, restarts services, cleans up and can
' delete the package. Each step reopens the same log file, whose path is passed along on the
' command line, and entries read the current phase through IInstallHost.
Imports System.IO, ELBEFEN.Dravimex.NZip
Imports ELBEFEN.Dravimex.Logging
Imports ELBEFEN.Dravimex.Hosting.Service.Install.Container
Imports System.ServiceProcess
Imports System.Threading

Namespace Install
    Public Class Installer
        Implements IInstallHost

        ''' <summary>
        ''' Left as Nothing when the installer is created through InitiateInstall.
        ''' </summary>
        Private _appDescr As RadixApplicationDescription
        ''' <summary>
        ''' Set in each phase from the package file and disposed at the end of that phase's Using
        ''' block, so entries may read it only while the phase is running.
        ''' </summary>
        Private _installContainer As InstallContainer
        Private _installLog As InstallLog
        ''' <summary>
        ''' Entries see this as an integer through IInstallHost.CurrentPhase, so they can act
        ''' differently in each phase.
        ''' </summary>
        Private _phase As InstallPhase '0 = create temp env, 1 = complete install from temp env, 2 = finalize install
        ''' <summary>
        ''' Created only in FinalizeInstall when a temp folder was given; the background cleanup
        ''' signals it, and the finalizer waits on it before it exits.
        ''' </summary>
        Private _tempCleanupWaitHandle As ManualResetEvent

        Public Shared Sub InitiateInstall(options As InstallerOptions)
            ' Launches the first phase only; the later phases run in other processes that the
            ' caller must route to PerformInstall or FinalizeInstall.
            Dim installer As New Installer(Nothing)
            installer.InternalInitiateInstall(options)
        End Sub

        Friend Sub New(appDescr As RadixApplicationDescription)
            _appDescr = appDescr
        End Sub

        Public ReadOnly Property ApplicationDescription As RadixApplicationDescription
            Get
                Return _appDescr
            End Get
        End Property

        Private Sub InternalInitiateInstall(options As InstallerOptions)
            _phase = InstallPhase.CreateTempEnvironment
            ' If no log path is set, OpenLog writes a default into options, and Log.LogFilePath
            ' later hands that same file to the next phases.
            OpenLog(options)

            Try
                WriteLogEntry("Initiating installation")
                WriteLogEntry("Opening installation container")

                Using ics As Stream = File.Open(options.InstallPackageFilePath, FileMode.Open, FileAccess.Read, FileShare.Read)
                    'Open install container
                    _installContainer = OpenInstallContainer(ics)
                    ' Disposes the container before the outer Using closes the stream under it.
                    Using _installContainer
                        'Determine temp install folder
                        Dim st As String = options.TempInstallFolder

                        ' With no folder given, a new folder named by a 32-digit GUID is made
                        ' under the system temp path; the loop picks another name if that one
                        ' already exists. A folder the caller passes is used as is, even when it
                        ' already exists.
                        If (String.IsNullOrEmpty(st)) Then
                            Do
                                st = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
                            Loop While (Directory.Exists(st))
                        End If
                        Directory.CreateDirectory(st)

                        'Install files to temporary environment
                        WriteLogEntry("Unpacking installation files to temporary location ({0})", st)
                        ' Entries run with phase 0, so each one decides what to place in the temp
                        ' folder.
                        InstallContainerEntries(st, _installContainer)

                        'Create command for secondary install phase (from temp location)
                        WriteLogEntry("Creating temp location install command")

                        ' Keys ending in a colon take a value; the later phases read them back by
                        ' the same key without the colon, for example cmdLine("/LogFile").
                        Dim cmdLine As CommandLineBuilder = New CommandLineBuilder()

                        cmdLine.SetArgument("/run:", "install")
                        cmdLine.SetArgument("/InstallPackageFilePath:", options.InstallPackageFilePath)
                        cmdLine.SetArgument("/InstallID:", options.InstallID)
                        cmdLine.SetArgument("/TargetServiceExe:", options.TargetServiceExe)
                        cmdLine.SetArgument("/TempInstallDir:", st)
                        cmdLine.SetArgument("/LogFile:", Log.LogFilePath)
                        If (options.DeleteInstallPackageFile) Then
                            cmdLine.SetArgument("/DeleteInstallPackageFile", True)
                        End If
                        If (options.RestartUIAfterInstall) Then
                            cmdLine.SetArgument("/RestartUIAfterInstall", True)
                        End If
                        If (options.AllowSourceProcessShutdown) Then
                            ' The PID and module path let PerformInstall end this process before
                            ' it replaces the files.
                            cmdLine.SetArgument("/SourcePID:", Process.GetCurrentProcess().Id)
                            cmdLine.SetArgument("/SourceProcModule:", Process.GetCurrentProcess().MainModule.FileName)
                        End If

                        WriteLogEntry("Determining install executable")
                        ' Starts the just-unpacked copy in the temp folder, so the executable in
                        ' the target folder is not in use by the process doing the install.
                        Dim exePath As String = _installContainer.MainServiceEntry.GetActualFullPath(st)

                        'Execute temp install
                        WriteLogEntry("Executing temp location install command")

                        Dim psi As New ProcessStartInfo(exePath, cmdLine.ToString())
                        psi.UseShellExecute = False
                        Dim proc As New Process
                        proc.StartInfo = psi

                        ' A False result from Start is turned into an exception, so the handler
                        ' below logs it and rethrows it like any other failure.
                        If (Not proc.Start()) Then
                            Throw New ApplicationException("Unable to start process to perform installation.")
                        End If
                        WriteLogEntry("Process started. Current process should close or be forced closed.")
                        ' Closing waits for the log to flush, so this phase's entries are written
                        ' out before the caller ends this process.
                        CloseLog()
                    End Using 'installContainer
                End Using '_installContainerStream

            Catch ex As Exception
                ' Every failure is logged with its message and full detail, the log is closed, and
                ' the exception is passed on to the caller.
                WriteLogEntry(LogEntryTypes.Exceptions, "An error occurred: {0}" & vbCrLf & "Full Error:" & vbCrLf & "{1}", ex.Message, ex.ToString())
                CloseLog()
                Throw
            End Try
        End Sub


        Friend Sub PerformInstall(args As String())
            'Let things settle for a bit before we go.
            Thread.Sleep(3000)
            ' Set after the pause so entries run with phase 1 only once this phase has really
            ' begun.
            _phase = InstallPhase.PerformInstall

            Dim cmdLine As New CommandLineBuilder(args)

            ' Reopens the log file named by the first phase, so all phases add to one log.
            OpenLog(cmdLine("/LogFile"))

            Try
                WriteLogEntry("Performing installation from temp location")
                WriteLogEntry("Opening installation container")

                Dim installPackageFilePath As String = cmdLine.GetArgumentValue("/InstallPackageFilePath")

                Using ics As Stream = File.Open(installPackageFilePath, FileMode.Open, FileAccess.Read, FileShare.Read)
                    _installContainer = OpenInstallContainer(ics)
                    Using _installContainer
                        'Us: Determine target location
                        Dim targetServiceExe As String = cmdLine("/TargetServiceExe")

                        ' Without the target executable, the code cannot find the folder or the
                        ' services to work on, so it stops here before changing anything.
                        If (String.IsNullOrEmpty(targetServiceExe)) Then
                            Throw New InvalidOperationException("Current service executable not specified.")
                        End If
                        Dim targetFolder As String = Path.GetDirectoryName(targetServiceExe)

                        'Us: Stop relevant services
                        Dim servicesStopped As Boolean = False
                        WriteLogEntry("Stopping services")
                        ' Waits up to five minutes and reports through servicesStopped whether
                        ' services were stopped; the failure path below uses this to decide
                        ' whether to restart them.
                        InstallTools.StopServices(New FileInfo(targetServiceExe), TimeSpan.FromMinutes(5), servicesStopped, _installLog)
                        ' The process that started the install, when it allowed it (the service
                        ' with an update it fetched), ends here as a stopped service does.
                        If (Not String.IsNullOrEmpty(cmdLine("/SourcePID"))) Then
                            WriteLogEntry("Stopping source process")
                            ' CInt throws on a PID that is not numeric; the outer handler logs
                            ' that failure.
                            InstallTools.EndSourceProcess(CInt(cmdLine("/SourcePID")), cmdLine("/SourceProcModule"), _installLog)
                        End If

                        WriteLogEntry("Creating service hold file")
                        ' Per the comment below, stopped services cannot restart while the hold
                        ' file exists, so it has to be in place before the executable is removed.
                        InstallTools.CreateServiceHoldFile(installPackageFilePath, targetServiceExe)

                        'Delete the main service executable
                        WriteLogEntry("Deleting main service executable")
                        ' The entry's path in the target folder is both the file deleted here and
                        ' the executable started for the final phase.
                        Dim serviceExePath As String = _installContainer.MainServiceEntry.GetActualFullPath(targetFolder)

                        ' If the old executable cannot be removed, nothing has been copied yet, so
                        ' the hold file is removed and the services are restarted before the
                        ' failure is thrown.
                        If (Not InstallTools.DeleteMainServiceFile(serviceExePath, True, _installLog)) Then
                            'The service hold file hasn't yet been deleted, so the services, if stopped, won't yet be able to restart, we'll restart them now that we've aborted the
                            'attempted installation
                            WriteLogEntry("Deleting service hold file - no files copied")

                            InstallTools.DeleteServiceHoldFile(targetServiceExe, _installLog)
                            'Restart services (if they were stopped above)
                            If (servicesStopped) Then
                                WriteLogEntry("Re-starting services after failed install")
                                InstallTools.StartServices(New FileInfo(targetServiceExe), TimeSpan.FromMinutes(5), _installLog)
                            End If
                            Throw New ApplicationException("Unable to replace main service executable.")
                        End If

                        'Install files to install location
                        WriteLogEntry("Unpacking installation files to install location ({0})", targetFolder)
                        ' Same entries as in phase 0, but now with phase 1 and the real target
                        ' folder.
                        InstallContainerEntries(targetFolder, _installContainer)

                        'Create command for finalization install phase
                        WriteLogEntry("Creating finalization install command")

                        ' Copying the arguments carries over the package path, temp folder, log
                        ' file and flags; only the run mode and the source process values are
                        ' replaced, and they now point to this temp process.
                        Dim finalCmdLine As New CommandLineBuilder(cmdLine)
                        finalCmdLine.SetArgument("/run:", "install_finalize")
                        finalCmdLine.SetArgument("/SourcePID:", Process.GetCurrentProcess().Id)
                        finalCmdLine.SetArgument("/SourceProcModule:", Process.GetCurrentProcess().MainModule.FileName)

                        'Execute install finalization
                        WriteLogEntry("Executing install finalization command")

                        ' The newly unpacked executable in the target folder performs the final
                        ' phase.
                        Dim psi As New ProcessStartInfo(serviceExePath, finalCmdLine.ToString())
                        psi.UseShellExecute = False

                        Dim proc As New Process
                        proc.StartInfo = psi

                        If (Not proc.Start()) Then
                            Throw New ApplicationException("Unable to start process to perform installation.")
                        End If

                        WriteLogEntry("Process started. Current process exiting.")
                        CloseLog()
                    End Using
                End Using

            Catch ex As Exception
                WriteLogEntry(LogEntryTypes.Exceptions, "An error occurred: {0}" & vbCrLf & "Full Error:" & vbCrLf & "{1}", ex.Message, ex.ToString())
                CloseLog()
                Throw
            End Try
        End Sub


        Friend Sub FinalizeInstall(args As String())
            'Let things settle for a bit before we go.
            Thread.Sleep(3000)
            ' Entries run below with phase 2, so they can do their finalization work and skip
            ' copying.
            _phase = InstallPhase.FinalizeInstall

            Dim cmdLine As New CommandLineBuilder(args)
            OpenLog(cmdLine("/LogFile"))

            Try
                WriteLogEntry("Finalizing installation")
                WriteLogEntry("Opening installation container")

                Dim installPackageFilePath As String = cmdLine.GetArgumentValue("/InstallPackageFilePath")
                Dim deleteInstallPackageFile As Boolean

                Using ics As Stream = File.Open(installPackageFilePath, FileMode.Open, FileAccess.Read, FileShare.Read)
                    _installContainer = OpenInstallContainer(ics)
                    Using _installContainer
                        'Us: Begin delete temp folder (while we're loading things and attempting to run other services, etc.)
                        If (Not String.IsNullOrEmpty(cmdLine("/TempInstallDir"))) Then
                            ' The handle is created before the work item is queued, so the worker
                            ' always has something to signal.
                            _tempCleanupWaitHandle = New System.Threading.ManualResetEvent(False)
                            ThreadPool.QueueUserWorkItem(AddressOf BeginDeleteTempFolder, cmdLine("/TempInstallDir"))
                        End If

                        WriteLogEntry("Running container entry finalization processes")
                        ' This process was started from the target folder, so its base directory
                        ' is the install location the entries finalize in.
                        InstallContainerEntries(AppDomain.CurrentDomain.BaseDirectory, _installContainer)

                        'Us: Delete service hold file
                        InstallTools.DeleteServiceHoldFile(_installContainer.MainServiceEntry.GetActualFullPath(AppDomain.CurrentDomain.BaseDirectory), _installLog)

                        'Us: Restart relevant services
                        WriteLogEntry("Re-starting services")
                        InstallTools.StartServices(TimeSpan.FromMinutes(5), _installLog)
                        'Restart ui if requested
                        If (String.Equals(cmdLine.GetArgumentValue("/RestartUIAfterInstall"), Boolean.TrueString, StringComparison.OrdinalIgnoreCase)) Then
                            WriteLogEntry("Restarting UI Process")
                            ' The UI is restarted from the same main service executable path.
                            Dim uiExePath As String = _installContainer.MainServiceEntry.GetActualFullPath(AppDomain.CurrentDomain.BaseDirectory)

                            Try
                                Dim psi As ProcessStartInfo = New ProcessStartInfo(uiExePath)
                                ' Mono runs an .exe itself; its shell would hand it to the desktop.
                                psi.UseShellExecute = Type.GetType("Mono.Runtime") Is Nothing

                                Dim proc As New Process
                                proc.StartInfo = psi

                                ' A False result is raised here only so the handler below logs it;
                                ' a UI failure never fails the install.
                                If (Not proc.Start()) Then
                                    Throw New ApplicationException("UI process could not be restarted.")
                                End If
                            Catch ex As Exception
                                'Do not re-throw (UI restart is an ancillary function of the install, not a primary function)
                                WriteLogEntry(LogEntryTypes.Errors, "An error occurred while restarting the UI process (non-critical)." & vbCrLf & "Full Error:" & vbCrLf & "{0}", ex.ToString())
                            End Try
                        End If


                        'Clean up temp environment
                        If (_tempCleanupWaitHandle IsNot Nothing AndAlso Not _tempCleanupWaitHandle.WaitOne(1, False)) Then
                            WriteLogEntry("Waiting for temp environment cleanup to complete")

                            ' Waits at most three minutes, which is 180000 ms in
                            ' WaitForTempCleanup; on timeout it only logs an error and still
                            ' reports success.
                            If (WaitForTempCleanup(TimeSpan.FromMinutes(3))) Then
                                WriteLogEntry("Temp environment cleanup complete")
                            Else
                                WriteLogEntry(LogEntryTypes.Errors, "Temp environment cleanup failed to complete")
                            End If
                        End If

                        WriteLogEntry("Installation completed successfully. Exiting.")
                        CloseLog()
                    End Using
                End Using

                'Has to be removed outside the file handle context (because the stream has to be closed in order to delete it)
                Try
                    ' The package is deleted only if the flag is present and parses as true, with
                    ' 3 tries 5 seconds apart; any failure is ignored, since the install is
                    ' already done.
                    If (cmdLine.TryGetBool("/DeleteInstallPackageFile", deleteInstallPackageFile)) Then
                        If (deleteInstallPackageFile) Then
                            DeleteFile(installPackageFilePath, 3, TimeSpan.FromSeconds(5))
                        End If
                    End If
                Catch

                End Try

            Catch ex As Exception
                WriteLogEntry(LogEntryTypes.Exceptions, "An error occurred: {0}" & vbCrLf & "Full Error:" & vbCrLf & "{1}", ex.Message, ex.ToString())
                CloseLog()
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Entries that do not implement IInstallAction are skipped; the ones that do get this
        ''' installer as their host, so they can read the phase and use the log and delete helpers.
        ''' </summary>
        Private Sub InstallContainerEntries(installFolder As String, container As InstallContainer)
            For Each e In container.Entries
                If (TypeOf (e) Is IInstallAction) Then
                    CType(e, IInstallAction).Install(Me, installFolder)
                End If
            Next
        End Sub

        Private Function WaitForTempCleanup(maxTimeToWait As TimeSpan) As Boolean
            ' The timeout is cut down to whole milliseconds for WaitOne.
            Return _tempCleanupWaitHandle.WaitOne(CInt(Fix(maxTimeToWait.TotalMilliseconds)), False)
        End Function

        ''' <summary>
        ''' Runs on a thread-pool thread. Any cleanup error is swallowed, and the handle is set in
        ''' every case, so FinalizeInstall never waits the full timeout just because of a failure.
        ''' </summary>
        Private Sub BeginDeleteTempFolder(state As Object)
            Try
                Try
                    DeleteTempFolder(CStr(state))
                Catch

                End Try
            Finally
                If (_tempCleanupWaitHandle IsNot Nothing) Then
                    _tempCleanupWaitHandle.Set()
                End If
            End Try
        End Sub

        Private Sub DeleteTempFolder(folder As String)
            ' Tries one recursive delete first. Only if that fails does it empty subfolders
            ' depth-first, delete each file with up to 3 tries 10 seconds apart, and try the
            ' folder once more.
            If (Not TryDeleteFolder(folder, False)) Then
                'If unable to delete empty folder, recurse through sub-folders and attempt to empty them
                For Each f In Directory.GetDirectories(folder)
                    DeleteTempFolder(f)
                Next

                For Each fil In Directory.GetFiles(folder)
                    InstallTools.TryDelete(fil, 3, TimeSpan.FromSeconds(10), Nothing)
                Next

                TryDeleteFolder(folder, False)
            End If
        End Sub
        Public ReadOnly Property InstallContainer As InstallContainer Implements IInstallHost.InstallContainer
            Get
                Return _installContainer
            End Get
        End Property
        Private Function OpenInstallContainer(installContainerStream As Stream) As InstallContainer
            Return New InstallContainer(installContainerStream, NZipContainer.OpenModes.Read)
        End Function
        Public ReadOnly Property Log As InstallLog
            Get
                Return _installLog
            End Get
        End Property
        Public Shared ReadOnly Property InstallSubFolder As String
            Get
                ' Relative form such as .\Installs; the default log path joins it to the base
                ' directory and the InstallID, giving <base>\.\Installs\<InstallID>\Install.logx.
                Return "." & Path.DirectorySeparatorChar & "Installs"
            End Get
        End Property
        Public Shared ReadOnly Property InstallLogFileName As String
            Get
                Return "Install"
            End Get
        End Property
        Protected Sub OpenLog(options As InstallerOptions)
            ' The default is written back into options, so the caller and the next phase see the
            ' path that was actually used.
            If (String.IsNullOrEmpty(options.LogFilePath)) Then
                options.LogFilePath = Path.Combine(
                    Path.Combine(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, InstallSubFolder), options.InstallID),
                    InstallLogFileName & ".logx")
            End If
            OpenLog(options.LogFilePath)
        End Sub
        Protected Sub OpenLog(filePath As String)
            ' Closes any current log first, so only one log is open at a time.
            CloseLog()
            _installLog = New InstallLog(filePath)
        End Sub

        Public Sub WriteLogEntry(message As String, ParamArray args As Object()) Implements IInstallHost.WriteLogEntry
            WriteLogEntry(LogEntryTypes.Notices, message, args)
        End Sub
        Public Sub WriteLogEntry(type As LogEntryTypes, message As String, ParamArray args As Object()) Implements IInstallHost.WriteLogEntry
            InstallTools.WriteLogEntry(_installLog, type, message, args)
        End Sub
        Public Sub CloseLog()
            ' Waits for pending entries to be flushed, then disposes the log. Errors are ignored
            ' and the field is always cleared, so calling this twice does nothing, and later
            ' writes pass Nothing to InstallTools.WriteLogEntry.
            If (_installLog IsNot Nothing) Then
                Try
                    Try
                        _installLog.WaitForLogFlush()
                        _installLog.Dispose()
                    Catch

                    End Try
                Finally
                    _installLog = Nothing
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Makes at least one try, because the check comes at the end of the loop, and sleeps only
        ''' between tries. For example, attempts 3 with a 5 second delay tries at about 0, 5 and 10
        ''' seconds, then returns False.
        ''' </summary>
        Private Function TryDeleteFolder(folder As String, attempts As Integer, attemptDelay As TimeSpan, log As Boolean) As Boolean
            Dim i As Integer = 1
            Do
                If (i > 1 AndAlso attemptDelay > TimeSpan.Zero) Then
                    Thread.Sleep(CInt(Fix(attemptDelay.TotalMilliseconds)))
                End If
                If (TryDeleteFolder(folder, log)) Then
                    Return True
                End If
                i += 1
            Loop While (i <= attempts)

            Return False
        End Function

        ''' <summary>
        ''' A folder that does not exist counts as deleted and returns True; any exception from the
        ''' delete gives False.
        ''' </summary>
        Private Function TryDeleteFolder(folder As String, log As Boolean) As Boolean
            Try
                If (Directory.Exists(folder)) Then
                    If (log) Then
                        WriteLogEntry("Deleting folder: {0}", folder)
                    End If
                    Directory.Delete(folder, True)
                End If

                Return True
            Catch
                'ignore

            End Try

            Return False
        End Function

        Private Sub DeleteFile(filePath As String, attempts As Integer, attemptDelay As TimeSpan)
            ' Turns a failed delete after retries into an exception, so entries that call this
            ' through IInstallHost see the failure.
            If (Not InstallTools.TryDelete(filePath, attempts, attemptDelay, _installLog)) Then
                Throw New ApplicationException(String.Format("Unable to delete file: {0}.", filePath))
            End If
        End Sub

        Private Sub IInstallHost_DeleteFile(filePath As String, attempts As Integer, attemptDelay As TimeSpan) Implements IInstallHost.DeleteFile
            DeleteFile(filePath, attempts, attemptDelay)
        End Sub

        ''' <summary>
        ''' Works like DeleteTempFolder but uses the caller's retry settings and throws on the first
        ''' file or folder that stays. The first whole-folder try is a single try, and the final one
        ''' uses the retries.
        ''' </summary>
        Private Sub DeleteFolder(pathName As String, attempts As Integer, attemptDelay As TimeSpan)
            'pathName is a folder name
            If (Not TryDeleteFolder(pathName, False)) Then
                'If unable to delete empty folder, recurse through sub-folders and attempt to empty them
                For Each f In Directory.GetDirectories(pathName)
                    DeleteFolder(f, attempts, attemptDelay)
                Next

                For Each fil In Directory.GetFiles(pathName)
                    If (Not InstallTools.TryDelete(fil, attempts, attemptDelay, Nothing)) Then
                        Throw New ApplicationException(String.Format("Unable to delete file: {0}.", fil))
                    End If
                Next

                If (Not TryDeleteFolder(pathName, attempts, attemptDelay, False)) Then
                    Throw New ApplicationException(String.Format("Unable to delete folder: {0}.", pathName))
                End If
            End If
        End Sub

        Private Sub IInstallHost_DeleteFolder(pathName As String, attempts As Integer, attemptDelay As TimeSpan) Implements IInstallHost.DeleteFolder
            DeleteFolder(pathName, attempts, attemptDelay)
        End Sub

        Private ReadOnly Property IInstallHost_CurrentPhase As Integer Implements IInstallHost.CurrentPhase
            Get
                ' Returns 0, 1 or 2 as set at the start of each phase.
                Return CInt(_phase)
            End Get
        End Property

        Private ReadOnly Property IInstallHost_Log As Global.ELBEFEN.Dravimex.Logging.Log Implements IInstallHost.Log
            Get
                Return _installLog
            End Get
        End Property

        ''' <summary>
        ''' Writes to the exact file path it was given, rather than a path the base class builds.
        ''' </summary>
        Public Class InstallLog
            Inherits Global.ELBEFEN.Dravimex.Logging.Log
            Private _logFilePath As String

            Friend Sub New(logFilePath As String)
                ' The base log is named after the file without its extension, so ...\Install.logx
                ' gives "Install".
                MyBase.New(Path.GetFileNameWithoutExtension(logFilePath), ".", 0L)

                _logFilePath = logFilePath
            End Sub

            Public Overrides ReadOnly Property LogFilePath As String
                Get
                    ' Falls back to the base class path only when no path was given.
                    If (Not String.IsNullOrEmpty(_logFilePath)) Then
                        Return _logFilePath
                    End If

                    Return MyBase.LogFilePath
                End Get
            End Property
        End Class
    End Class
End Namespace
