' Marks a FileSys File as the main service executable entry, handing it unchanged to the
' InstallFileEntry base constructor.
Imports ELBEFEN.Dravimex.Hosting.Service.Install.FileSys
Imports ELBEFEN.Dravimex.Hosting.Service.Install

Namespace Install.Container

    Public Class MainServiceExeFileEntry
        Inherits InstallFileEntry
        ''' <summary>
        ''' Protected, so only derived types can create an entry without a file.
        ''' </summary>
        Protected Sub New()
        End Sub

        Public Sub New(ByVal file As ELBEFEN.Dravimex.Hosting.Service.Install.FileSys.File)
            MyBase.New(file)
        End Sub

    End Class

End Namespace
