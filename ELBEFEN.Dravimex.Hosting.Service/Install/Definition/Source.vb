Imports System.IO
Imports ELBEFEN.Dravimex.Hosting.Service.Install.FileSys

Namespace Install.Definition
    ''' <summary>
    ''' Where an install definition's files come from: a tree of files (GetInstallContent) and a
    ''' stream for each of them, looked up by the file's full name in that tree.
    ''' </summary>
    Public MustInherit Class Source

        Public Sub New()
        End Sub

        Public MustOverride ReadOnly Property Description() As String

        Public Overridable Overloads Function Equals(ByVal otherSource As Source) As Boolean
            ' An Overloads taking Source, not an override of Object.Equals. EqualityComparer(Of
            ' Source).Default and collection lookups therefore still use Object.Equals.
            Return ReferenceEquals(Me, otherSource)
        End Function

        ''' <summary>
        ''' Protected, so InstallDefinition reaches it through InternalGetInstallContent. Each
        ''' implementation shown here builds a new tree on every call.
        ''' </summary>
        Protected MustOverride Function GetInstallContent() As Folder

        ''' <summary>
        ''' filePathName is a file's full name within the tree that GetInstallContent returned.
        ''' </summary>
        Public MustOverride Function OpenContentStream(ByVal filePathName As String) As Stream

        ''' <summary>
        ''' The definition folder the content is merged into; the install folder itself by default.
        ''' </summary>
        Public Overridable Function GetInstallDestination(ByVal installDefinition As InstallDefinition) As DefinitionFolder
            ' Reading InstallFolder runs ResetContent when the content is invalid. ResetContent
            ' sets _contentValid to True first, so this call from inside its own merge loop
            ' returns the folder without starting another reset.
            Return installDefinition.InstallFolder
        End Function

        Friend Function InternalGetInstallContent() As Folder
            Return GetInstallContent()
        End Function

        Public Overrides Function ToString() As String
            Return Description
        End Function

    End Class

    ''' <summary>
    ''' A single file on disk, placed in the install folder under its own name.
    ''' </summary>
    Public Class FileSource
        Inherits Source

        Private ReadOnly _filePath As String

        Public Sub New(ByVal filePath As String)
            ' GetFullPath fixes the path against the current directory now, so a later change of
            ' the current directory does not move the source.
            _filePath = Path.GetFullPath(filePath)
        End Sub

        Public ReadOnly Property FilePath() As String
            Get
                Return _filePath
            End Get
        End Property

        Public Overrides ReadOnly Property Description() As String
            Get
                Return _filePath
            End Get
        End Property

        Protected Overrides Function GetInstallContent() As Folder
            Dim root As New Folder()
            ' Example: a path ending in "app.exe" gives one file "app.exe" at the root, with its
            ' write time in UTC.
            root.GetFile(Path.GetFileName(_filePath), True).LastWriteTime = IO.File.GetLastWriteTimeUtc(_filePath)
            Return root
        End Function

        Public Overrides Function OpenContentStream(ByVal filePathName As String) As Stream
            ' filePathName is ignored because this source holds only one file. FileShare.Read lets
            ' other readers open the file while it is being read.
            Return IO.File.Open(_filePath, FileMode.Open, FileAccess.Read, FileShare.Read)
        End Function

    End Class

    ''' <summary>
    ''' Every file under a folder on disk, with its sub-folders.
    ''' </summary>
    Public Class FolderSource
        Inherits Source

        Private ReadOnly _folderPath As String

        Public Sub New(ByVal folderPath As String)
            _folderPath = Path.GetFullPath(folderPath)
        End Sub

        Public ReadOnly Property FolderPath() As String
            Get
                Return _folderPath
            End Get
        End Property

        Public Overrides ReadOnly Property Description() As String
            Get
                Return _folderPath
            End Get
        End Property

        Protected Overrides Function GetInstallContent() As Folder
            Dim root As New Folder()
            ' basePath ends in exactly one separator, so Substring leaves a path relative to the
            ' folder. Example: folder "C:\out" and file "C:\out\bin\a.dll" give "bin\a.dll".
            Dim basePath As String = _folderPath.TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
            For Each filePath As String In Directory.GetFiles(_folderPath, "*", SearchOption.AllDirectories)
                root.GetFile(filePath.Substring(basePath.Length), True).LastWriteTime = IO.File.GetLastWriteTimeUtc(filePath)
            Next
            Return root
        End Function

        Public Overrides Function OpenContentStream(ByVal filePathName As String) As Stream
            ' Leading slashes are removed, because Path.Combine returns a rooted second path on
            ' its own and would drop _folderPath.
            Dim relative As String = filePathName.TrimStart("\"c, "/"c).Replace("\"c, Path.DirectorySeparatorChar)
            Return IO.File.Open(Path.Combine(_folderPath, relative), FileMode.Open, FileAccess.Read, FileShare.Read)
        End Function

    End Class
End Namespace

Namespace Install.Definition
    ''' <summary>
    ''' Every file in a zip archive, with the folders it names.
    ''' </summary>
    Public Class ZipFileSource
        Inherits Source

        Private ReadOnly _zipFilePath As String

        Public Sub New(ByVal zipFilePath As String)
            _zipFilePath = Path.GetFullPath(zipFilePath)
        End Sub

        Public Overrides ReadOnly Property Description() As String
            Get
                Return _zipFilePath
            End Get
        End Property

        Protected Overrides Function GetInstallContent() As Folder
            Dim root As New Folder()
            Using archive As Compression.ZipArchive = Compression.ZipFile.OpenRead(_zipFilePath)
                For Each entry As Compression.ZipArchiveEntry In archive.Entries
                    ' Entries whose names end in "/" are directory entries and get no file. Entry
                    ' times are offsets, converted here to UTC.
                    If Not entry.FullName.EndsWith("/") Then
                        root.GetFile(entry.FullName, True).LastWriteTime = entry.LastWriteTime.UtcDateTime
                    End If
                Next
            End Using
            Return root
        End Function

        ''' <summary>
        ''' The entry is copied out, so the archive is closed again before the stream is read.
        ''' </summary>
        Public Overrides Function OpenContentStream(ByVal filePathName As String) As Stream
            ' Both names are normalized to forward slashes, with no leading slash on the requested
            ' name, and compared ignoring case. "\Bin\a.dll" therefore matches the entry
            ' "bin/a.dll", and the first match wins.
            Dim name As String = filePathName.TrimStart("\"c, "/"c).Replace("\"c, "/"c)
            Using archive As Compression.ZipArchive = Compression.ZipFile.OpenRead(_zipFilePath)
                For Each entry As Compression.ZipArchiveEntry In archive.Entries
                    If String.Equals(entry.FullName.Replace("\"c, "/"c), name, StringComparison.OrdinalIgnoreCase) Then
                        Dim content As New MemoryStream()
                        Using entryStream As Stream = entry.Open()
                            entryStream.CopyTo(content)
                        End Using
                        ' The whole entry is held in memory. Position is reset so the reader
                        ' starts at the first byte.
                        content.Position = 0
                        Return content
                    End If
                Next
            End Using
            ' Reached only when no entry matches, after the archive has been closed.
            Throw New FileNotFoundException("File not found in the zip file: " & filePathName)
        End Function

    End Class
End Namespace
