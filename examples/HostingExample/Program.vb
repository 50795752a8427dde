Imports ELBEFEN.Dravimex.Hosting.Service.Install.Definition
Imports ELBEFEN.Dravimex.Hosting.Service.Install.Definition.UI

' Example of the hosting part (005): an application of its own run by the host. With no arguments
' it opens the host's ConfigForm; /run:debug runs its service; /designer shows the install package
' designer on a new definition with a folder source (the folder given after it, else this one).
Public Module Program

    Public Sub Main(ByVal args As String())
        If args.Length > 0 AndAlso String.Equals(args(0), "/designer", StringComparison.OrdinalIgnoreCase) Then
            ShowDesigner(If(args.Length > 1, args(1), AppDomain.CurrentDomain.BaseDirectory))
        Else
            ELBEFEN.Dravimex.Hosting.Service.Program.RunFromMain(New ExampleApplicationDescription(), args)
        End If
    End Sub

    Private Sub ShowDesigner(ByVal folder As String)
        Application.EnableVisualStyles()
        Dim definition As New InstallDefinition()
        definition.Sources.Add(New FolderSource(folder))
        Dim view As New InstallDefinitionView()
        view.Dock = DockStyle.Fill
        view.RegisterStandardFileSourceHandler()
        view.RegisterStandardFolderSourceHandler()
        view.RegisterStandardZipFileSourceHandler()
        view.InstallDefinition = definition
        Using form As New Form()
            form.Text = "Install Package Designer"
            form.ClientSize = New Size(900, 600)
            form.Controls.Add(view)
            Application.Run(form)
        End Using
    End Sub

End Module
