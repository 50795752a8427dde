Imports System.IO
Imports System.IO.Compression

Namespace ELBEFEN.Dravimex.Tools.Zip
''' <summary>
''' Reads a zip file through the framework's ZipArchive. Enumerating gives the entries in the
''' order of the zip's central directory; Close releases the file.
''' </summary>
Public Class ZipFile
    Implements IEnumerable

    Private _name As String
    Private _archive As ZipArchive
    Private _entries As List(Of ZipEntry)

    Public Sub New(ByVal name As String)
        _name = name
        _archive = New ZipArchive(New FileStream(name, FileMode.Open, FileAccess.Read, FileShare.Read), ZipArchiveMode.Read)
        _entries = New List(Of ZipEntry)(_archive.Entries.Count)
        For index As Integer = 0 To _archive.Entries.Count - 1
            _entries.Add(New ZipEntry(_archive.Entries(index), index))
        Next
    End Sub

    ''' <summary>
    ''' The path the zip was opened from.
    ''' </summary>
    Public ReadOnly Property Name() As String
        Get
            Return _name
        End Get
    End Property

    Public Function GetInputStream(ByVal entry As ZipEntry) As Stream
        Return GetInputStream(entry.ZipFileIndex)
    End Function

    ''' <summary>
    ''' A new stream of the uncompressed content of the entry at that index.
    ''' </summary>
    Public Function GetInputStream(ByVal entryIndex As Long) As Stream
        Return _archive.Entries(CInt(entryIndex)).Open()
    End Function

    Public Sub Close()
        If _archive IsNot Nothing Then
            _archive.Dispose()
            _archive = Nothing
        End If
    End Sub

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return _entries.GetEnumerator()
    End Function
End Class
End Namespace
