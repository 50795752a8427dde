' Extracts every entry of a zip archive into a fresh, uniquely named folder under the temp path
' and deletes that folder again on disposal. ExtractAll creates the folder, whose path also marks
' the session as used, then streams each entry through WriteZipEntry, which rejects entries
' resolving outside the folder. Dispose closes the archive and removes the extracted files.
Imports System.IO

Namespace ELBEFEN.Dravimex.Tools.Zip
Public Class ZipSession
    Implements IDisposable

    Private _zipFile As ZipFile
    Private _tempExtractPath As String

#Region "Private methods"
    ''' <summary>
    ''' Removes the folder with all its contents; any error is swallowed so Dispose still finishes.
    ''' </summary>
    Private Shared Sub CleanExtractPath(ByVal path As String)
        Try
            Directory.Delete(path, True)
        Catch
        End Try
    End Sub
#End Region

#Region "Public constructor/properties/methods"
    Public Sub New(ByVal zipFileName As String)
        Me.New(New ZipFile(zipFileName))
    End Sub
    ''' <summary>
    ''' The session takes over the archive: Dispose closes it.
    ''' </summary>
    Public Sub New(ByVal zipFile As ZipFile)
        _zipFile = zipFile
    End Sub
    Public ReadOnly Property ZipFile() As ZipFile
        Get
            Return _zipFile
        End Get
    End Property
    Public ReadOnly Property ExtractFolder() As String
        Get
            Return _tempExtractPath
        End Get
    End Property
    Public Sub ExtractAll()
        ' The extract path is set on the first call, so a second call throws.
        If _tempExtractPath IsNot Nothing Then
            Throw New ApplicationException("The session can only be used once.")
        End If

        CreateExtractFolder()
        For Each entry As ZipEntry In _zipFile
            WriteZipEntry(entry, _tempExtractPath)
        Next
    End Sub
#End Region

#Region "Private extract helper methods"
    Private Sub WriteZipEntry(ByVal entry As ZipEntry, ByVal folder As String)
        ' The trailing separator keeps the prefix check exact: with base "C:\t\a\", an entry
        ' "..\ab\x" resolves to "C:\t\ab\x" and is rejected, whereas a base of "C:\t\a" would have
        ' matched it.
        Dim basePath As String = Path.GetFullPath(folder)
        If Not basePath.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
            basePath &= Path.DirectorySeparatorChar
        End If
        Dim outputPath As String = Path.GetFullPath(Path.Combine(basePath, entry.Name.Replace("/"c, Path.DirectorySeparatorChar)))
        If Not outputPath.StartsWith(basePath, StringComparison.OrdinalIgnoreCase) Then
            Throw New ApplicationException("The zip entry '" & entry.Name & "' lies outside the extract folder.")
        End If
        Directory.CreateDirectory(Path.GetDirectoryName(outputPath))
        ' A folder entry ("sub/") has no content; its folder now exists.
        If entry.IsDirectory Then
            Return
        End If

        ' FileMode.Create replaces any file of the same name.
        Using outputStream As FileStream = File.Open(outputPath, _
            FileMode.Create, FileAccess.Write, FileShare.None)

            Using inputStream As Stream = _zipFile.GetInputStream(entry.ZipFileIndex)
                Dim buffer(4095) As Byte
                ' Copies in 4 KB chunks until Read returns 0 at the end of the entry.
                Dim bytesRead As Integer = inputStream.Read(buffer, 0, buffer.Length)
                While bytesRead > 0
                    outputStream.Write(buffer, 0, bytesRead)
                    bytesRead = inputStream.Read(buffer, 0, buffer.Length)
                End While
            End Using
        End Using
    End Sub
    Private Sub CreateExtractFolder()
        Dim folderPath As String
        ' Draws new GUID names until one is not yet taken under the temp folder.
        Do
            folderPath = Path.Combine(Path.GetTempPath, Guid.NewGuid.ToString("N"))
        Loop While System.IO.Directory.Exists(folderPath)
        System.IO.Directory.CreateDirectory(folderPath)
        _tempExtractPath = folderPath
    End Sub
#End Region

#Region "IDisposable interface"
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
    Protected Sub Dispose(ByVal disposing As Boolean)
        ' The archive is closed only when called from Dispose; the temp folder is removed in
        ' either case and the fields are reset, so a repeated Dispose does nothing.
        If disposing AndAlso _zipFile IsNot Nothing Then
            _zipFile.Close()
            _zipFile = Nothing
        End If

        If _tempExtractPath IsNot Nothing Then
            CleanExtractPath(_tempExtractPath)
            _tempExtractPath = Nothing
        End If
    End Sub
#End Region
End Class
End Namespace
