Imports System.Threading
Imports ELBEFEN.Dravimex.Hosting.Service.Install
Imports ELBEFEN.Dravimex.Hosting.Service.Install.Container
Imports ELBEFEN.Dravimex.Hosting.Service.Install.Definition
Imports ELBEFEN.Dravimex.NZip

Namespace Install

    ''' <summary>
    ''' xUnit creates a new instance for each test, so every test gets its own temp root, and
    ''' Dispose removes it afterwards.
    ''' </summary>
    Public Class InstallPackageTests
        Implements IDisposable

        Private ReadOnly _root As String = Path.Combine(Path.GetTempPath(), "installtest-" & Guid.NewGuid().ToString("N"))

        Public Sub New()
            Directory.CreateDirectory(_root)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Try
                ' Cleanup failures are ignored so that a file still locked by a child process does
                ' not fail a test that has already passed.
                Directory.Delete(_root, True)
            Catch
            End Try
        End Sub

        Private Shared Sub WriteFile(ByVal folder As String, ByVal relativePath As String, ByVal text As String)
            ' Relative paths are written with backslashes, as the package's entry names are, and
            ' converted to the platform separator before any file is touched.
            Dim filePath As String = Path.Combine(folder, relativePath.Replace("\"c, Path.DirectorySeparatorChar))
            ' Creates the parent folders first, because WriteAllText does not create them.
            Directory.CreateDirectory(Path.GetDirectoryName(filePath))
            System.IO.File.WriteAllText(filePath, text)
        End Sub

        Private Shared Function ReadFile(ByVal folder As String, ByVal relativePath As String) As String
            Return System.IO.File.ReadAllText(Path.Combine(folder, relativePath.Replace("\"c, Path.DirectorySeparatorChar)))
        End Function

        ' A definition over the folder: keep.txt NoReplace, the "old" folder Delete, the "skip" folder excluded.
        Private Shared Function CreateDefinition(ByVal sourceFolder As String, ByVal mainExe As String) As InstallDefinition
            Dim def As New InstallDefinition()
            def.Sources.Add(New FolderSource(sourceFolder))
            ' The casts and property sets below assume the source folder supplies the main exe,
            ' data\keep.txt and the "old" folder. If GetFile or GetFolder returns Nothing, the
            ' following member access throws, so every caller writes those files. The "skip"
            ' folder alone is optional.
            def.MainExeFile = CType(def.InstallFolder.GetFile(mainExe, False), DefinitionFile)
            CType(def.InstallFolder.GetFile("data\keep.txt", False), DefinitionFile).DeploymentAction = DeploymentActions.NoReplace
            CType(def.InstallFolder.GetFolder("old", False), DefinitionFolder).DeploymentAction = DeploymentActions.Delete
            If def.InstallFolder.GetFolder("skip", False) IsNot Nothing Then
                CType(def.InstallFolder.GetFolder("skip", False), DefinitionFolder).InstallMode = InstallIncludeModes.Exclude
            End If
            ' Packaging starts from content rebuilt from the sources, as Create Install Package does.
            def.ResetContent()
            Return def
        End Function

        Private Shared Sub WritePackage(ByVal def As InstallDefinition, ByVal packagePath As String)
            ' Using statements close the container first and then the FileStream, so the container
            ' is disposed while its stream is still open.
            Using fs As FileStream = System.IO.File.Open(packagePath, FileMode.Create, FileAccess.ReadWrite, FileShare.None)
                Using def.CreateInstallContainer(fs)
                End Using
            End Using
        End Sub

        <Fact>
        Public Sub APackageReadsBackWithItsFilesFoldersDatesAndDeploymentActions()
            Dim source As String = Path.Combine(_root, "source")
            WriteFile(source, "App.exe", "exe")
            WriteFile(source, "data\settings.xml", "<settings/>")
            WriteFile(source, "data\keep.txt", "keep")
            WriteFile(source, "old\obsolete.txt", "obsolete")
            WriteFile(source, "skip\secret.txt", "secret")
            ' A fixed UTC stamp is set only on settings.xml, so a matching time read back must
            ' come from that file's own write time.
            Dim stamp As New DateTime(2020, 5, 17, 8, 30, 12, DateTimeKind.Utc)
            System.IO.File.SetLastWriteTimeUtc(Path.Combine(source, "data", "settings.xml"), stamp)

            Dim packagePath As String = Path.Combine(_root, "app.package")
            WritePackage(CreateDefinition(source, "App.exe"), packagePath)

            Using fs As FileStream = System.IO.File.OpenRead(packagePath)
                Using container As New InstallContainer(fs, NZipContainer.OpenModes.Read)
                    ' OfType keeps only the file entries. Ordinal ordering makes the comparison
                    ' independent of the order the container lists them in.
                    Dim entries As List(Of InstallFileEntry) = container.Entries.OfType(Of InstallFileEntry)().ToList()
                    Assert.Equal(New String() {"App.exe", "data\keep.txt", "data\settings.xml", "old\obsolete.txt"},
                                 entries.Select(Function(e) e.FullPathName).OrderBy(Function(n) n, StringComparer.Ordinal).ToArray())
                    Assert.Equal("App.exe", container.MainServiceEntry.FullPathName)

                    Dim settings As InstallFileEntry = entries.Single(Function(e) e.FullPathName = "data\settings.xml")
                    ' ToUniversalTime makes the comparison independent of whether LastWriteTime
                    ' comes back as local or UTC time.
                    Assert.Equal(stamp, settings.LastWriteTime.ToUniversalTime())
                    Using reader As New StreamReader(settings.OpenDataStream())
                        Assert.Equal("<settings/>", reader.ReadToEnd())
                    End Using

                    Dim folder As DefinitionFolder = container.DeploymentFolder
                    Assert.Equal(DeploymentActions.NoReplace, CType(folder.GetFile("data\keep.txt", False), DefinitionFile).DeploymentAction)
                    ' The Delete action was set on the "old" folder, yet the file inside it reads
                    ' back as Delete, so the package records the folder's action on its files.
                    Assert.Equal(DeploymentActions.Delete, CType(folder.GetFile("old\obsolete.txt", False), DefinitionFile).DeploymentAction)
                    Assert.Equal(DeploymentActions.Default, CType(folder.GetFile("data\settings.xml", False), DefinitionFile).DeploymentAction)
                    Assert.Equal(stamp, folder.GetFile("data\settings.xml", False).LastWriteTime.ToUniversalTime())
                    Assert.Null(folder.GetFolder("skip", False))
                End Using
            End Using
        End Sub

        <Fact>
        Public Sub ContentResetKeepsSettingsOfFilesStillSuppliedAndDropsTheRest()
            Dim source As String = Path.Combine(_root, "source")
            WriteFile(source, "App.exe", "exe")
            WriteFile(source, "data\keep.txt", "keep")
            WriteFile(source, "old\obsolete.txt", "obsolete")
            Dim def As InstallDefinition = CreateDefinition(source, "App.exe")
            ' The reference is taken before the reset so that Assert.Same can show the reset keeps
            ' the same DefinitionFile object, not just an equal one.
            Dim keep As DefinitionFile = CType(def.InstallFolder.GetFile("data\keep.txt", False), DefinitionFile)

            ' Removing the only file in "old" from the source leaves that folder with nothing
            ' supplied, so the reset is expected to drop it together with its Delete setting.
            System.IO.File.Delete(Path.Combine(source, "old", "obsolete.txt"))
            def.ResetContent()

            Assert.Same(keep, def.InstallFolder.GetFile("data\keep.txt", False))
            Assert.Equal(DeploymentActions.NoReplace, keep.DeploymentAction)
            Assert.Null(def.InstallFolder.GetFolder("old", False))
            Assert.NotNull(def.MainExeFile)
        End Sub

        <Fact>
        Public Sub APackageWithoutAMainExecutableIsRefused()
            Dim source As String = Path.Combine(_root, "source")
            WriteFile(source, "readme.txt", "text")
            ' No MainExeFile is set, and packaging is expected to refuse with
            ' InvalidOperationException. A MemoryStream is enough because nothing has to reach
            ' disk.
            Dim def As New InstallDefinition()
            def.Sources.Add(New FolderSource(source))
            Using stream As New MemoryStream()
                Assert.Throws(Of InvalidOperationException)(Sub() def.CreateInstallContainer(stream))
            End Using
        End Sub

        ' Overrides are kept by target and filters. Read back from a package, each applies by its filters, an
        ' edited override still marks its folder changed; a changed filter frees the old key, and an equal
        ' override can replace one.
        <Fact>
        Public Sub SyncOverridesReadBackFollowTheirEdits()
            Dim source As String = Path.Combine(_root, "source")
            WriteFile(source, "App.exe", "exe")
            WriteFile(source, "data\keep.txt", "keep")
            WriteFile(source, "old\obsolete.txt", "obsolete")
            Dim def As InstallDefinition = CreateDefinition(source, "App.exe")
            def.InstallFolder.SyncOverrides.Add(New DefinitionFolder.SyncOverride(Targets.Files, "*.log", DeploymentActions.Delete))
            ' Nothing for the filters leaves this override on the default filter.
            def.InstallFolder.SyncOverrides.Add(New DefinitionFolder.SyncOverride(Targets.Files, Nothing, DeploymentActions.NoReplace))
            Dim packagePath As String = Path.Combine(_root, "app.package")
            WritePackage(def, packagePath)

            Using fs As FileStream = System.IO.File.OpenRead(packagePath)
                Using container As New InstallContainer(fs, NZipContainer.OpenModes.Read)
                    Dim folder As DefinitionFolder = container.DeploymentFolder
                    ' The override left with the default filter ("*.*") takes the files that "*.log" does not.
                    Assert.Equal(DeploymentActions.NoReplace, folder.GetFileDeploymentAction("notes.txt"))
                    Dim changes As Integer = 0
                    ' Counting Changed events shows that editing an override's filters after
                    ' read-back still notifies its folder.
                    AddHandler folder.Changed, Sub() changes += 1
                    folder.SyncOverrides(0).Filters = "*.txt"
                    Assert.NotEqual(0, changes)

                    ' Index 0 now has the key (Files, "*.txt"), so adding a new "*.log" override
                    ' succeeds because the old key was freed by the filter edit.
                    folder.SyncOverrides.Add(New DefinitionFolder.SyncOverride(Targets.Files, "*.log", DeploymentActions.NoReplace))
                    ' The list is now [0] (Files, "*.txt", Delete), [1] (Files, default filter,
                    ' NoReplace), [2] (Files, "*.log", NoReplace). The replacement has the same
                    ' key as entry 0, which is why the indexer accepts it in that slot.
                    Dim replacement As New DefinitionFolder.SyncOverride(Targets.Files, "*.txt", DeploymentActions.Install)
                    folder.SyncOverrides(0) = replacement
                    Assert.Same(replacement, folder.SyncOverrides.FindByKey(Targets.Files, "*.txt"))
                    Assert.Equal(DeploymentActions.NoReplace, folder.SyncOverrides.FindByKey(Targets.Files, "*.log").OverrideAction)
                End Using
            End Using
        End Sub

        ' The three phases, each a process of its own: this one unpacks to a temp folder and starts the
        ' copy there with /run:install, which replaces the installed files and starts the installed
        ' program with /run:install_finalize.
        <Fact>
        Public Sub InitiateInstallReplacesTheProgramsFilesThroughBothPhases()
            ' The copies below come from the test's own output folder, so both the installed and
            ' the source folders hold a runnable HostingExample with its libraries.
            Dim programFolder As String = AppDomain.CurrentDomain.BaseDirectory
            Dim installed As String = Path.Combine(_root, "installed")
            Dim source As String = Path.Combine(_root, "source")
            For Each folder As String In New String() {installed, source}
                Directory.CreateDirectory(folder)
                For Each filePath As String In Directory.GetFiles(programFolder)
                    Dim name As String = Path.GetFileName(filePath)
                    ' StartsWith also takes files such as the exe's .config. Test runner and
                    ' Microsoft libraries are left out of both copies.
                    If name.StartsWith("HostingExample.exe") OrElse (name.EndsWith(".dll") AndAlso Not name.StartsWith("xunit") AndAlso Not name.StartsWith("Microsoft.")) Then
                        System.IO.File.Copy(filePath, Path.Combine(folder, name))
                    End If
                Next
            Next
            ' The installed folder gets the old content and the source gets the new. Each file's
            ' expected end state then shows which deployment action was applied to it.
            WriteFile(installed, "data\settings.xml", "old settings")
            WriteFile(installed, "data\keep.txt", "old keep")
            WriteFile(installed, "old\obsolete.txt", "obsolete")
            WriteFile(source, "data\settings.xml", "new settings")
            WriteFile(source, "data\keep.txt", "new keep")
            WriteFile(source, "old\obsolete.txt", "obsolete")

            Dim packagePath As String = Path.Combine(_root, "update.package")
            WritePackage(CreateDefinition(source, "HostingExample.exe"), packagePath)

            Dim targetExe As String = Path.Combine(installed, "HostingExample.exe")
            Dim options As New InstallerOptions("test", packagePath)
            ' The target exe is the copy in the installed folder, so the phases replace files
            ' there and not in the test's own folder.
            options.TargetServiceExe = targetExe
            options.LogFilePath = Path.Combine(_root, "logs", "Install.logx")
            ' With the package set to be deleted, its disappearance is a second signal, besides
            ' the log text, that the last phase has finished.
            options.DeleteInstallPackageFile = True
            Installer.InitiateInstall(options)

            ' The log is re-read every 500 ms for up to 120 seconds. IOException is swallowed
            ' while the file does not exist yet or is held by a writer. The loop stops on success
            ' plus a deleted package, on any error text, or on the deadline.
            Dim deadline As DateTime = DateTime.UtcNow.AddSeconds(120)
            Dim log As String = String.Empty
            Do
                Thread.Sleep(500)
                Try
                    log = System.IO.File.ReadAllText(options.LogFilePath)
                Catch ex As IOException
                End Try
            Loop Until (log.Contains("Installation completed successfully") AndAlso Not System.IO.File.Exists(packagePath)) OrElse
                       log.Contains("An error occurred") OrElse DateTime.UtcNow > deadline

            Assert.DoesNotContain("An error occurred", log)
            Assert.Contains("Installation completed successfully", log)
            Assert.Equal("new settings", ReadFile(installed, "data\settings.xml"))
            ' keep.txt is NoReplace, so the installed "old keep" survives, while settings.xml, on
            ' the default action, takes the packaged "new settings".
            Assert.Equal("old keep", ReadFile(installed, "data\keep.txt"))
            Assert.False(System.IO.File.Exists(Path.Combine(installed, "old", "obsolete.txt")))
            Assert.True(System.IO.File.Exists(targetExe))
            ' After the final phase the hold file derived from the target exe's path must be gone.
            Assert.False(System.IO.File.Exists(InstallTools.GetServiceHoldFilePath(targetExe)))
            Assert.False(System.IO.File.Exists(packagePath))
        End Sub

    End Class
End Namespace
