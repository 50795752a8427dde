Imports ELBEFEN.Dravimex.Hosting.Service

Namespace Hosting

    Public Class CommandLineBuilderTests

        ''' <summary>
        ''' The installer writes "/Name:" keys and reads them back as "/Name" from the next phase's
        ''' command line, which it builds with ToString.
        ''' </summary>
        <Fact>
        Public Sub ReadsBackWhatItWroteInBothKeyFormsWithQuotedPaths()
            Dim written As New CommandLineBuilder(New String() {"/run:debug"})
            written.SetArgument("/run:", "install")
            written.SetArgument("/LogFile:", "/tmp/my logs/Install.logx")
            written.SetArgument("/TempInstallDir", "C:\Program Files\App\")
            written.SetArgument("/DeleteInstallPackageFile", True)
            ' One-argument form: the value is part of the key string itself.
            written.SetArgument("/run:install_finalize")

            Dim read As New CommandLineBuilder(written.ToArray)
            Assert.Equal("install_finalize", read("/run:"))
            Assert.Equal("/tmp/my logs/Install.logx", read("/LogFile"))
            ' The lookup ignores case, and a key matches with or without its trailing colon.
            Assert.Equal("C:\Program Files\App\", read.GetArgumentValue("/tempinstalldir:"))
            Dim flag As Boolean
            Assert.True(read.TryGetBool("/DeleteInstallPackageFile:", flag))
            Assert.True(flag)
            ' A key that was never written makes TryGetBool return False.
            Assert.False(read.TryGetBool("/RestartUIAfterInstall", flag))
            Assert.False(read.Contains("/dbsync"))
            Assert.Equal("/run:install_finalize ""/LogFile:/tmp/my logs/Install.logx"" ""/TempInstallDir:C:\Program Files\App\\"" /DeleteInstallPackageFile:True", written.ToString)
        End Sub

    End Class

End Namespace
