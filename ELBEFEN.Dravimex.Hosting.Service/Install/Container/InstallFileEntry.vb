' Represents one file stored in the install package and carries it from packing to installation.
' When packing, the entry is built from a file-system file, given the compression storage
' provider, and filled from a definition source through WriteSourceFile. At install time the host
' calls Install through IInstallAction. Install picks the phase that matches the host's current
' phase and asks ShouldInstall. OnInstall then applies the file's deployment action, and
' WriteToFolder unpacks the file with retries. On serialization a version number is appended after
' the base entry data and read back in the same order.
Imports System.IO
Imports ELBEFEN.Dravimex.Hosting.Service.Install.FileSys
Imports ELBEFEN.Dravimex.Hosting.Service.Install.Definition
Imports ELBEFEN.Dravimex.NZip

Namespace Install.Container
    'Represents a deployed file in the Install container.
    Public Class InstallFileEntry
        Inherits NZipFileEntry
        Implements IInstallAction

        ''' <summary>
        ''' This is the format version of the entry's own data. New entries take it from
        ''' CurrentImplementationVersion and deserialized entries take it from the stream. The
        ''' parameterless constructor leaves it at zero until OnDeserialize runs.
        ''' </summary>
        Protected SerializationVersion As Int32

        'Deserialization Constructor
        Protected Sub New()

        End Sub

        'Input Construction
        Public Sub New(ByVal file As FileSys.File)
            MyBase.New(file.FullName, file.LastWriteTime)
            ' Each new entry gets the same compression provider type that InstallContainer
            ' registers.
            Me.StorageProviders.Add(New ComsCompressionStorageProvider())
            Me.SerializationVersion = Me.CurrentImplementationVersion
        End Sub

        Protected Overridable ReadOnly Property CurrentImplementationVersion() As Int32
            Get
                Return 1
            End Get
        End Property

#Region "Writing to the container"
        Friend Sub WriteSourceFile(ByVal container As InstallContainer, ByVal source As Definition.Source)
            ' The source is asked for content by the entry's full path name. The stream is
            ' disposed once its data has been written into the container.
            Using contentStream As Stream = source.OpenContentStream(Me.FullPathName)
                Me.WriteDataStream(container, contentStream)
            End Using
        End Sub
#End Region

#Region "Installing the file"

        'The base installer will simply write to the target folder.
        Protected Overridable Sub OnInstall(ByVal host As IInstallHost, ByVal folder As String, ByVal phase As InstallPhase)
            ' Only the PerformInstall phase consults the deployment action. Any other phase that
            ' reaches this method skips these checks and goes straight to unpacking.
            If (phase = InstallPhase.PerformInstall) Then
                'We retrieve this every time just in case we change it as part of the install process
                Dim installFile As DefinitionFile = TryCast(host.InstallContainer.DeploymentFolder.GetFile(Me.FullPathName, False), DefinitionFile)
                If (installFile Is Nothing) Then
                    'This should never happen
                    host.WriteLogEntry("Unknown file in install: {0}", Me.FullPathName)
                    Return
                Else
                    Dim action As DeploymentActions = installFile.DeploymentAction
                    If (action = DeploymentActions.Delete) Then
                        'We don't have the file, but we need to delete it. This may happen if the user manually creates
                        'files and folders with this intention
                        Dim fullFilePath As String = Me.GetActualFullPath(folder)
                        If (System.IO.File.Exists(fullFilePath)) Then
                            host.WriteLogEntry("Deleting file from deployment: {0}", Me.FullPathName)
                            ' The host is asked for up to three delete attempts with a ten-second
                            ' wait. The method returns without unpacking whether or not the file
                            ' existed.
                            host.DeleteFile(fullFilePath, 3, TimeSpan.FromSeconds(10))
                        End If
                        Return
                    ElseIf (action = DeploymentActions.NoReplace) Then
                        Dim fullFilePath As String = Me.GetActualFullPath(folder)
                        If (System.IO.File.Exists(fullFilePath)) Then
                            host.WriteLogEntry("File already exists. Skipping deployment: {0}", Me.FullPathName)
                            Return
                        End If
                    ElseIf (action = DeploymentActions.OverwriteOnly) Then
                        Dim fullFilePath As String = Me.GetActualFullPath(folder)
                        If Not System.IO.File.Exists(fullFilePath) Then
                            host.WriteLogEntry("File does not exist. Skipping deployment: {0}", Me.FullPathName)
                            Return
                        End If
                    End If
                End If
            End If
            'Write out the file
            host.WriteLogEntry("Unpacking file: {0}", Me.FullPathName)
            WriteToFolder(host, folder)
        End Sub

        Private Sub Install(ByVal host As IInstallHost, ByVal folder As String) Implements IInstallAction.Install
            'Derived classes should override the OnInstall to do the actual installation, and call this base class installer at 
            'the appropriate point
            For Each phase As Object In [Enum].GetValues(GetType(InstallPhase))
                ' Enum values are compared with the host's phase as integers. The first match
                ' decides the phase, and the method returns whether or not the file is installed
                ' in that phase.
                If (DirectCast(phase, Int32) = host.CurrentPhase) Then
                    If (Me.ShouldInstall(host, folder, DirectCast(phase, InstallPhase))) Then
                        Me.OnInstall(host, folder, DirectCast(phase, InstallPhase))
                    End If
                    Return
                End If
            Next
            ' This is reached only when CurrentPhase matches no InstallPhase value. By default it
            ' does nothing.
            Me.OnInstallPhaseNotRecognized(host, folder)
        End Sub

        Protected Overridable Sub OnInstallPhaseNotRecognized(ByVal host As IInstallHost, ByVal folder As String)
        End Sub

        Protected Friend Overridable Function ShouldInstall(ByVal host As IInstallHost, ByVal folder As String, ByVal phase As InstallPhase) As Boolean
            ' Returns True for every phase except FinalizeInstall, so by default the file is
            ' written in all other phases.
            Return Not (phase = InstallPhase.FinalizeInstall)
        End Function

#End Region

#Region "Serialization"
        Protected Overrides Sub OnSerialize(ByVal container As ELBEFEN.Dravimex.NZip.NZipContainer, ByVal stream As System.IO.Stream)
            MyBase.OnSerialize(container, stream)
            ' The version is written after the base data, and OnDeserialize reads it at the same
            ' position, so these two methods must change together.
            InstallerUtils.WriteSerializeVersion(stream, Me.SerializationVersion)
        End Sub

        Protected Overrides Sub OnDeserialize(ByVal stream As System.IO.Stream)
            MyBase.OnDeserialize(stream)
            Me.SerializationVersion = InstallerUtils.ReadSerializeVersion(stream)
        End Sub

#End Region

        'Writes the file to the folder, retrying on failure
        Public Overloads Sub WriteToFolder(ByVal host As IInstallHost, ByVal folderName As String)
            ' Example with the defaults: if attempts 1 and 2 fail, they log 2 and then 1 retries
            ' remaining and each sleeps 5 seconds. A failure on attempt 3 is rethrown unchanged. A
            ' success at any point leaves the loop.
            Dim attempt As Int32 = 1
            Do
                Try
                    Me.WriteToFolder(folderName)
                    Exit Do
                Catch ex As Exception
                    If (attempt >= Me.MaxWriteToFolderAttempts) Then
                        Throw
                    End If
                    host.WriteLogEntry(Logging.LogEntryTypes.Warning, "Error while writing file '{0}'. Retries remaining: {1}" & Chr(13) & Chr(10) & "Error: {2}", Me.GetActualFullPath(folderName), Me.MaxWriteToFolderAttempts - attempt, ex.Message)
                    If (Me.WriteToFolderRetryDelaySeconds > 0) Then
                        Threading.Thread.Sleep(Me.WriteToFolderRetryDelaySeconds * 1000)
                    End If
                End Try
                attempt += 1
            Loop
        End Sub

        Protected Overridable ReadOnly Property MaxWriteToFolderAttempts() As Int32
            Get
                Return 3
            End Get
        End Property

        Protected Overridable ReadOnly Property WriteToFolderRetryDelaySeconds() As Int32
            Get
                Return 5
            End Get
        End Property

    End Class
End Namespace
