' Shared helpers for the installer. They cover compact version stamps for serialized entries, file
' deletion with retries, ending processes, stopping and starting services through the service
' control manager, hold-file handling, and running the service executable's installer in its own
' application domain. The deletion helpers build on each other: DeleteMainServiceFile and
' DeleteServiceHoldFile call the timed TryDelete, which repeats the single-shot TryDelete. Most
' logging goes through WriteLogEntry, which accepts a null log and discards logging errors.
Imports System.IO
Imports ELBEFEN.Dravimex.Logging

Namespace Install
    Friend Module InstallerUtils



#Region "Serialization versioning"
        'Writes the specified serialize version to the stream
        Public Sub WriteSerializeVersion(ByVal stream As Stream, ByVal serializationVersion As Int32)
            ' The writer is not disposed, so the caller's stream stays open for the rest of the
            ' entry's data.
            Dim writer As New BinaryWriter(stream)
            ' Seven-bit encoding stores values from 0 to 127 in one byte. Version 1 takes a single
            ' byte, while a value of 200 would take two.
            writer.WritePositiveInteger(serializationVersion)
        End Sub

        'Reads the serialize version from the specified stream
        Public Function ReadSerializeVersion(ByVal stream As Stream) As Int32
            Dim reader As New BinaryReader(stream)
            ' Reads the seven-bit form back, consuming one byte for each seven bits of the value,
            ' and throws on a malformed sequence.
            Return reader.ReadPositiveInteger()
        End Function

#Region "Compact Streamer"
        ''' <summary>
        ''' This subclass exists only to reach the protected Write7BitEncodedInt of
        ''' System.IO.BinaryWriter. Inside this module it shadows the framework name.
        ''' </summary>
        Private Class BinaryWriter
            Inherits System.IO.BinaryWriter

            Public Sub New(ByVal output As Stream)
                MyBase.New(output)
            End Sub

            Public Sub WritePositiveInteger(ByVal value As Integer)
                Me.Write7BitEncodedInt(value)
            End Sub

        End Class

#End Region

#Region "Compact Streamer"
        Private Class BinaryReader
            Inherits System.IO.BinaryReader

            Public Sub New(ByVal output As Stream)
                MyBase.New(output)
            End Sub

            Public Function ReadPositiveInteger() As Integer
                Return Me.Read7BitEncodedInt()
            End Function

        End Class

#End Region
#End Region

    End Module

    Public Module InstallTools
        Public Function DeleteMainServiceFile(ByVal mainServiceFilePath As String, ByVal tryKillProcess As Boolean, ByVal log As ELBEFEN.Dravimex.Logging.Log) As Boolean
            ' firstAttempt records that the first delete round has failed and the kill step has
            ' run. triedKill then allows one more round, so at most two rounds are made, each of
            ' five tries five seconds apart.
            Dim firstAttempt As Boolean = False
            Dim triedKill As Boolean = False
            While True
                'Try deleting!
                If (InstallTools.TryDelete(mainServiceFilePath, 5, TimeSpan.FromSeconds(5), log)) Then
                    Return True
                End If
                'We failed
                If (Not firstAttempt) Then
                    firstAttempt = True
                    'The first attempt failed. Try to kill all processes running from the same path
                    If (tryKillProcess) Then
                        ' Every running process is checked. Any error while reading a process's
                        ' main module, killing it or waiting is ignored, and each Process object
                        ' is disposed.
                        For Each process As System.Diagnostics.Process In System.Diagnostics.Process.GetProcesses()
                            Try
                                If (ServiceInfo.IsMatchingImagePath(process.MainModule.FileName, mainServiceFilePath)) Then
                                    WriteLogEntry(log, "Attempting KILL of process with same path ({0})", process.MainModule.FileName)
                                    process.Kill()
                                    ' Waits up to ten seconds for the process to exit before the
                                    ' next process is checked.
                                    process.WaitForExit(10000)
                                End If
                            Catch ex As Exception
                                'We'll ignore any errors
                            Finally
                                process.Dispose()
                            End Try
                        Next
                    End If
                End If
                ' Trace: round one fails and sets firstAttempt, and triedKill is set here. Round
                ' two fails and exits the loop, so the method returns False. tryKillProcess only
                ' decides whether processes are killed between the two rounds.
                If (firstAttempt) Then
                    If (triedKill) Then
                        Exit While
                    End If
                    triedKill = True
                End If
            End While
            Return False
        End Function

        ''' <summary>
        ''' Ends the process with this id when its main module is moduleFilePath (under Mono that is
        ''' the runtime, so any process it runs matches). A process already gone is left at that.
        ''' </summary>
        Public Sub EndSourceProcess(ByVal processID As Integer, ByVal moduleFilePath As String, ByVal log As Log)
            Try
                Using process As System.Diagnostics.Process = System.Diagnostics.Process.GetProcessById(processID)
                    ' The path comparison ignores case. A process whose main module differs is
                    ' logged and left running.
                    If (String.Equals(process.MainModule.FileName, moduleFilePath, StringComparison.OrdinalIgnoreCase)) Then
                        WriteLogEntry(log, "Attempting KILL of source process {0} ({1})", processID, moduleFilePath)
                        process.Kill()
                        process.WaitForExit(10000)
                    Else
                        WriteLogEntry(log, "Process {0} is not the source process ({1}); left running", processID, moduleFilePath)
                    End If
                End Using
            Catch ex As ArgumentException
                WriteLogEntry(log, "Source process {0} already ended", processID)
            Catch ex As Exception
                WriteLogEntry(log, Logging.LogEntryTypes.Errors, "Unable to end source process {0}: {1}", processID, ex.Message)
            End Try
        End Sub

        Public Function TryDelete(ByVal filePath As String, ByVal attempts As Int32, ByVal attemptDelay As TimeSpan, ByVal log As Logging.Log) As Boolean
            Dim attempt As Int32 = 1
            Do
                ' The delay applies only between tries, so five tries with a five-second delay
                ' wait twenty seconds at most. The count is checked after each try, so even zero
                ' tries still makes one attempt.
                If (attempt > 1 AndAlso attemptDelay > TimeSpan.Zero) Then
                    Threading.Thread.Sleep(CInt(Math.Truncate(attemptDelay.TotalMilliseconds)))
                End If
                If (TryDelete(filePath, log)) Then
                    Return True
                End If
                attempt += 1
            Loop While attempt <= attempts
            Return False
        End Function

        Public Function TryDelete(ByVal filePath As String, ByVal log As Logging.Log) As Boolean
            Try
                ' A missing file counts as success. Only an exception from the existence check or
                ' the delete yields False.
                If (IO.File.Exists(filePath)) Then
                    WriteLogEntry(log, "Deleting file: {0}", filePath)
                    IO.File.Delete(filePath)
                End If
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        Friend Function GetServiceHoldFilePath() As String
            ' With no argument, the hold file sits next to the entry assembly's file.
            Return GetServiceHoldFilePath(System.Reflection.Assembly.GetEntryAssembly.Location)
        End Function

        Friend Function GetServiceHoldFilePath(ByVal targetServiceExe As String) As String
            ' Example: a service at C:\Svc\Host.exe gets the hold file
            ' C:\Svc\Host.exe.installHold.
            Return targetServiceExe & ".installHold"
        End Function

        Public Sub CreateServiceHoldFile(ByVal installInfo As String, ByVal targetServiceExe As String)
            ' CreateText replaces any existing hold file. The file holds an Info line and an
            ' Initiated line stamped with local time in a 12-hour clock format.
            Using write As StreamWriter = IO.File.CreateText(GetServiceHoldFilePath(targetServiceExe))
                write.Write("Info: ")
                write.Write(installInfo)
                write.WriteLine()
                write.Write("Initiated: ")
                write.Write(Date.Now.ToString("MM/dd/yy hh:mm tt"))
                write.WriteLine()
                write.Flush()
            End Using
        End Sub

        Public Sub DeleteServiceHoldFile(ByVal targetServiceExe As String, ByVal log As Logging.Log)
            ' Unlike TryDelete, this method raises failure as an exception after five tries, five
            ' seconds apart.
            If (Not TryDelete(GetServiceHoldFilePath(targetServiceExe), 5, TimeSpan.FromSeconds(5), log)) Then
                Throw New ApplicationException("Unable to delete service hold file.")
            End If
        End Sub

        Public Sub StopServices(ByVal sourceExeFile As IO.FileInfo, ByVal timeout As TimeSpan, ByRef servicesRunning As Boolean, ByVal log As Log)
            ' servicesRunning is reassigned for each matching service, so after the loop it
            ' reflects the last service handled. With no matching service, it keeps the caller's
            ' value.
            For Each service As ServiceInfo In ServiceInfo.FindServices(sourceExeFile.FullName)
                StopServices(service.ServiceName, timeout, servicesRunning, log)
            Next
        End Sub

        Public Sub StopServices(ByVal serviceName As String, ByVal timeout As TimeSpan, ByRef servicesRunning As Boolean, ByVal log As Log)
            Using controller As New System.ServiceProcess.ServiceController(serviceName)
                If (controller.Status = System.ServiceProcess.ServiceControllerStatus.Stopped) Then
                    servicesRunning = False
                    WriteLogEntry(log, "Service '{0}' already stopped", serviceName)
                Else
                    servicesRunning = True
                    WriteLogEntry(log, "Stopping service '{0}'. Current status: {1}", serviceName, controller.Status)
                    ' Stop is skipped when a stop is already pending, so only the wait follows.
                    If (controller.Status <> System.ServiceProcess.ServiceControllerStatus.StopPending AndAlso controller.Status <> System.ServiceProcess.ServiceControllerStatus.Stopped) Then
                        controller.Stop()
                    End If
                    'Wait until the status changes and the timeout is reached
                    controller.WaitForStatus(System.ServiceProcess.ServiceControllerStatus.Stopped, timeout)
                    'Check to make sure the status change is correct. The WaitForStatus does not throw an exception if the timeoutis reached
                    If (controller.Status <> System.ServiceProcess.ServiceControllerStatus.Stopped) Then
                        ' The exception carries the status last read, so a service stuck in
                        ' StopPending is reported with that status.
                        Throw New TimeoutException(String.Format("Unable to stop service '{0}'. Current status: {1}.", serviceName, controller.Status))
                    End If
                    WriteLogEntry(log, "Service '{0}' stopped", serviceName)
                End If
            End Using
        End Sub

        Public Sub StartServices(ByVal timeout As TimeSpan, ByVal log As Log)
            For Each service As ServiceInfo In ServiceInfo.FindServices()
                StartServices(service.ServiceName, timeout, log)
            Next
        End Sub
        Public Sub StartServices(ByVal sourceExeFile As IO.FileInfo, ByVal timeout As TimeSpan, ByVal log As Log)
            For Each service As ServiceInfo In ServiceInfo.FindServices(sourceExeFile.FullName)
                StartServices(service.ServiceName, timeout, log)
            Next
        End Sub
        Public Sub StartServices(ByVal serviceName As String, ByVal timeout As TimeSpan, ByVal log As Log)
            Dim attemptNumber As Int32 = 1
            ' attempt starts each pass as True and is cleared only after a caught failure. The
            ' loop therefore ends after a success, after finding the service already running, or
            ' through the rethrow.
            Dim attempt As Boolean = False
            'Retry up to three times
            Do
                attempt = True
                Using controller As New System.ServiceProcess.ServiceController(serviceName)
                    If (controller.Status = System.ServiceProcess.ServiceControllerStatus.Running) Then
                        WriteLogEntry(log, Logging.LogEntryTypes.Debug, "Service '{0}' already started", serviceName)
                    Else
                        WriteLogEntry(log, "Starting service '{0}'. Current status: {1}", serviceName, controller.Status)
                        Try
                            ' Start is skipped when a start is already pending, and the method
                            ' then only waits.
                            If (controller.Status <> System.ServiceProcess.ServiceControllerStatus.StartPending AndAlso controller.Status <> System.ServiceProcess.ServiceControllerStatus.Running) Then
                                controller.Start()
                            End If
                            'Wait until the status changes and the timeout is reached
                            controller.WaitForStatus(System.ServiceProcess.ServiceControllerStatus.Running, timeout)
                            'Check to make sure the status change is correct. The WaitForStatus does not throw an exception if the timeoutis reached
                            If (controller.Status <> System.ServiceProcess.ServiceControllerStatus.Running) Then
                                Throw New TimeoutException(String.Format("Unable to start service '{0}'. Current status: {1}.", serviceName, controller.Status))
                            End If
                            WriteLogEntry(log, "Service '{0}' started", serviceName)
                        Catch ex As Exception
                            'Try again if we can
                            If (attemptNumber >= 3) Then
                                'we tried three times. Just rethrow to exit the loop
                                Throw
                            End If
                            'We don't need to rethrow. We just try again.
                            If (log IsNot Nothing) Then log.Write(String.Format("Error while starting service '{0}'. Retries remaining: {1}", serviceName, 3 - attemptNumber), ex)
                            ' A fixed five-second pause comes before the next pass, which re-reads
                            ' the status with a new controller.
                            Threading.Thread.Sleep(5000)
                            attempt = False
                        End Try
                    End If
                End Using
                attemptNumber += 1
            Loop While Not attempt
        End Sub

        Public Sub ExecuteServiceInstallerDomain(ByVal mainServiceExeFilePath As String)
            Dim domainSetup As New AppDomainSetup
            ' Example: for C:\Svc\Host.exe, the domain reads C:\Svc\Host.exe.config and uses
            ' C:\Svc as its application base.
            domainSetup.ConfigurationFile = mainServiceExeFilePath & ".config"
            'The application base is expected to be the directory containing the application config file.
            'Note that this should not be the directory containing the application.
            domainSetup.ApplicationBase = Path.GetDirectoryName(domainSetup.ConfigurationFile)
            'Retrieve the current permission set
            Dim permissions As Security.PermissionSet = Nothing
            ' The new domain gets the current domain's default grant set when one exists, and full
            ' trust otherwise. It also gets the current evidence.
            If (AppDomain.CurrentDomain.ApplicationTrust IsNot Nothing AndAlso AppDomain.CurrentDomain.ApplicationTrust.DefaultGrantSet IsNot Nothing) Then
                permissions = AppDomain.CurrentDomain.ApplicationTrust.DefaultGrantSet.PermissionSet
            End If
            If permissions Is Nothing Then
                permissions = New Security.PermissionSet(Security.Permissions.PermissionState.Unrestricted)
            End If
            Dim domain As AppDomain = AppDomain.CreateDomain("ServiceInstaller", AppDomain.CurrentDomain.Evidence, domainSetup, permissions, Nothing)
            Try
                'Load the install assembly and run the entry point with the automated install argument
                Dim builder As New CommandLineBuilder
                builder.SetArgument("/run:", "service_install_auto")
                ' ExecuteAssembly runs the executable's entry point on this thread and returns
                ' when it finishes. Its return value is ignored.
                domain.ExecuteAssembly(mainServiceExeFilePath, Nothing, builder.ToArray)
            Finally
                ' The domain is unloaded even if the entry point throws, which releases the
                ' assemblies loaded into it.
                AppDomain.Unload(domain)
            End Try
        End Sub


        Friend Sub WriteLogEntry(ByVal log As Logging.Log, ByVal message As String, ByVal ParamArray args() As Object)
            WriteLogEntry(log, Logging.LogEntryTypes.Normal, message, args)
        End Sub
        Friend Sub WriteLogEntry(ByVal log As Logging.Log, ByVal type As Logging.LogEntryTypes, ByVal message As String, ByVal ParamArray args() As Object)
            Try
                If (Not log Is Nothing) Then
                    ' String.Format runs inside the Try, so a mismatched format string is
                    ' swallowed along with any logging failure.
                    log.Write(type, String.Format(message, args))
                End If
            Catch
            End Try
        End Sub
    End Module

End Namespace
