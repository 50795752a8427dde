Imports System.IO.Compression
Imports ELBEFEN.Dravimex.Tools.Zip

Namespace Tools

    Public Class ZipSessionTests

        ''' <summary>
        ''' Writes a zip with a GUID file name in the temp folder, so runs never share a file, and
        ''' returns its path for the caller to delete.
        ''' </summary>
        Private Shared Function WriteZip(ParamArray names() As String) As String
            Dim zipPath As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".zip")
            Using archive As New ZipArchive(File.Create(zipPath), ZipArchiveMode.Create)
                For Each name As String In names
                    Dim entry As ZipArchiveEntry = archive.CreateEntry(name)
                    ' Names ending in "/" are folder entries and get no content; every other entry
                    ' holds "content of " plus its name.
                    If Not name.EndsWith("/") Then
                        Using writer As New StreamWriter(entry.Open())
                            writer.Write("content of " & name)
                        End Using
                    End If
                Next
            End Using
            Return zipPath
        End Function

        <Fact>
        Public Sub ExtractAll_KeepsSubFoldersAndContent_AndDisposeRemovesThem()
            ' "sub/" is only a folder entry, so three files are expected after extraction.
            Dim zipPath As String = WriteZip("top.tif", "sub/", "sub/page1.tif", "sub/deeper/page2.tif")
            Try
                Dim folder As String
                Using session As New ZipSession(zipPath)
                    session.ExtractAll()
                    folder = session.ExtractFolder
                    Assert.Equal("content of top.tif", File.ReadAllText(Path.Combine(folder, "top.tif")))
                    Assert.Equal("content of sub/page1.tif", File.ReadAllText(Path.Combine(folder, "sub", "page1.tif")))
                    Assert.Equal("content of sub/deeper/page2.tif", File.ReadAllText(Path.Combine(folder, "sub", "deeper", "page2.tif")))
                    Assert.Equal(3, Directory.GetFiles(folder, "*", SearchOption.AllDirectories).Length)
                    ' A second ExtractAll on the same session must raise ApplicationException.
                    Assert.Throws(Of ApplicationException)(Sub() session.ExtractAll())
                End Using
                ' Disposing the session must remove the whole extract folder, subfolders included.
                Assert.False(Directory.Exists(folder))
                ' The zip was closed, so it can be deleted.
                File.Delete(zipPath)
            Finally
                ' Runs when an assertion fails before the explicit delete, so the zip does not
                ' stay in the temp folder.
                If File.Exists(zipPath) Then File.Delete(zipPath)
            End Try
        End Sub

        <Fact>
        Public Sub ExtractAll_EntryOutsideTheFolder_Throws()
            Dim outsideName As String = Guid.NewGuid().ToString("N") & ".tif"
            ' The "../" prefix points the entry one level above where it would land; the GUID name
            ' makes the later existence check unambiguous.
            Dim zipPath As String = WriteZip("../" & outsideName)
            Try
                Using session As New ZipSession(zipPath)
                    Assert.Throws(Of ApplicationException)(Sub() session.ExtractAll())
                End Using
                ' Checks the temp folder to show the rejected entry was never written.
                Assert.False(File.Exists(Path.Combine(Path.GetTempPath(), outsideName)))
            Finally
                File.Delete(zipPath)
            End Try
        End Sub

    End Class

End Namespace
