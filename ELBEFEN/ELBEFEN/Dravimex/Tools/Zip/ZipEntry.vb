Imports System.IO.Compression

Namespace ELBEFEN.Dravimex.Tools.Zip
''' <summary>
''' One entry of a ZipFile: its path inside the zip ("/" between folders), its position there and
''' its date.
''' </summary>
Public Class ZipEntry

    Private _name As String
    Private _zipFileIndex As Long
    Private _modificationDateUtc As DateTime

    Friend Sub New(ByVal entry As ZipArchiveEntry, ByVal zipFileIndex As Long)
        _name = entry.FullName
        _zipFileIndex = zipFileIndex
        _modificationDateUtc = entry.LastWriteTime.UtcDateTime
    End Sub

    Public ReadOnly Property Name() As String
        Get
            Return _name
        End Get
    End Property

    ''' <summary>
    ''' A folder entry is named with a trailing "/" and has no content.
    ''' </summary>
    Public ReadOnly Property IsDirectory() As Boolean
        Get
            Return _name.EndsWith("/")
        End Get
    End Property

    Public ReadOnly Property ZipFileIndex() As Long
        Get
            Return _zipFileIndex
        End Get
    End Property

    Public ReadOnly Property ModificationDateUtc() As DateTime
        Get
            Return _modificationDateUtc
        End Get
    End Property
End Class
End Namespace
