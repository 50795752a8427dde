Imports System.IO
Imports System.Collections.ObjectModel
Imports ELBEFEN.Dravimex.Hosting.Service.Install.FileSys
Imports ELBEFEN.Dravimex.Hosting.Service.Install.Container
Imports ELBEFEN.Dravimex.NZip

Namespace Install.Definition
    ''' <summary>
    ''' What an install package holds: the sources whose files are merged into InstallFolder, the
    ''' settings made on that folder tree, and which file is the main executable.
    ''' CreateInstallContainer writes the package.
    ''' </summary>
    Public Class InstallDefinition

        Public Event InstallContentInvalidated As EventHandler
        Public Event InstallContentReset As EventHandler

        Private ReadOnly _sources As SourceCollection
        Private ReadOnly _installFolder As DefinitionFolder
        Private _mainExeFile As DefinitionFile
        Private _contentValid As Boolean = True

        Public Sub New()
            _sources = New SourceCollection(Me)
            _installFolder = New DefinitionFolder(Nothing)
        End Sub

        Public ReadOnly Property Sources() As Collection(Of Source)
            Get
                Return _sources
            End Get
        End Property

        ''' <summary>
        ''' The root of the package's folder tree. After the sources change it is rebuilt on first
        ''' read, unless a listener of InstallContentInvalidated has already called ResetContent.
        ''' </summary>
        Public ReadOnly Property InstallFolder() As DefinitionFolder
            Get
                If Not _contentValid Then ResetContent()
                Return _installFolder
            End Get
        End Property

        Public Property MainExeFile() As DefinitionFile
            Get
                Return _mainExeFile
            End Get
            Set(ByVal value As DefinitionFile)
                If value IsNot Nothing AndAlso Not value.IsChildOfFolder(_installFolder) Then
                    Throw New ArgumentException("The main executable must be a file of the install folder.")
                End If
                _mainExeFile = value
            End Set
        End Property

        Private Sub OnSourcesChanged()
            _contentValid = False
            RaiseEvent InstallContentInvalidated(Me, EventArgs.Empty)
        End Sub

        ''' <summary>
        ''' Merges the content of every source into InstallFolder again. Items and settings that
        ''' a source still supplies are kept, items no source supplies any more are removed unless
        ''' they were made in the designer.
        ''' </summary>
        Public Sub ResetContent()
            _contentValid = True
            _installFolder.ClearSources()
            For Each source As Source In _sources
                Merge(source.GetInstallDestination(Me), source.InternalGetInstallContent(), source)
            Next
            _installFolder.RemoveUnsupportedItems()
            If _mainExeFile IsNot Nothing AndAlso Not _mainExeFile.IsChildOfFolder(_installFolder) Then
                _mainExeFile = Nothing
            End If
            RaiseEvent InstallContentReset(Me, EventArgs.Empty)
        End Sub

        Private Shared Sub Merge(ByVal destination As DefinitionFolder, ByVal content As Folder, ByVal source As Source)
            destination.Sources.Add(content)
            For Each folder As Folder In content.Folders
                Merge(CType(destination.GetFolder(folder.Name, True), DefinitionFolder), folder, source)
            Next
            For Each file As FileSys.File In content.Files
                CType(destination.GetFile(file.Name, True), DefinitionFile).AddSource(file, source)
            Next
        End Sub

        ''' <summary>
        ''' Writes the package to stream: the main executable entry, an entry for every file not
        ''' excluded, and the definition entry with the folder tree and its deployment settings.
        ''' The caller disposes the container returned, which ends the package.
        ''' </summary>
        Public Function CreateInstallContainer(ByVal stream As Stream) As InstallContainer
            Dim installFolder As DefinitionFolder = Me.InstallFolder
            If _mainExeFile Is Nothing Then Throw New InvalidOperationException("Main executable not specified.")
            If _mainExeFile.InstallMode = InstallIncludeModes.Exclude Then Throw New InvalidOperationException("The main executable is excluded from the install.")

            Dim container As New InstallContainer(stream, NZipContainer.OpenModes.Write)
            Try
                Dim mainEntry As New MainServiceExeFileEntry(_mainExeFile)
                mainEntry.WriteSourceFile(container, _mainExeFile.Source)
                WriteFileEntries(container, installFolder)

                Dim definitionEntry As New InstallDefinitionEntry(installFolder.CreateInstallCopy())
                definitionEntry.WriteToContainer(container)
            Catch
                container.Dispose()
                Throw
            End Try
            Return container
        End Function

        Private Sub WriteFileEntries(ByVal container As InstallContainer, ByVal folder As DefinitionFolder)
            For Each file As DefinitionFile In folder.Files
                If file IsNot _mainExeFile AndAlso file.InstallMode <> InstallIncludeModes.Exclude Then
                    Dim entry As New InstallFileEntry(file)
                    If file.Source Is Nothing Then
                        ' A file no source supplies (one only to be deleted) is stored empty.
                        entry.WriteDataStream(container, New MemoryStream())
                    Else
                        entry.WriteSourceFile(container, file.Source)
                    End If
                End If
            Next
            For Each child As DefinitionFolder In folder.Folders
                If child.InstallMode <> InstallIncludeModes.Exclude Then WriteFileEntries(container, child)
            Next
        End Sub

        ''' <summary>
        ''' Notes every change to the list, so the install folder is rebuilt.
        ''' </summary>
        Private Class SourceCollection
            Inherits Collection(Of Source)

            Private ReadOnly _owner As InstallDefinition

            Public Sub New(ByVal owner As InstallDefinition)
                _owner = owner
            End Sub

            Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As Source)
                If item Is Nothing Then Throw New ArgumentNullException("item")
                MyBase.InsertItem(index, item)
                _owner.OnSourcesChanged()
            End Sub

            Protected Overrides Sub SetItem(ByVal index As Integer, ByVal item As Source)
                If item Is Nothing Then Throw New ArgumentNullException("item")
                MyBase.SetItem(index, item)
                _owner.OnSourcesChanged()
            End Sub

            Protected Overrides Sub RemoveItem(ByVal index As Integer)
                MyBase.RemoveItem(index)
                _owner.OnSourcesChanged()
            End Sub

            Protected Overrides Sub ClearItems()
                MyBase.ClearItems()
                _owner.OnSourcesChanged()
            End Sub
        End Class

    End Class
End Namespace
