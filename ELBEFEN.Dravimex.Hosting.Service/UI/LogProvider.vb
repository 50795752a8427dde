Imports System.IO
Imports System.Configuration
Imports ELBEFEN.Dravimex.Logging

Namespace UI
    ''' <summary>
    ''' Finds the logs there are to view for an application: the host service log, the logs in
    ''' the default log folder and in every folder a "&lt;log&gt;.Log Folder" setting names, and the
    ''' install logs.
    ''' </summary>
    Public NotInheritable Class LogProvider

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Only logs whose file exists are listed, each once; rolled-over files (Name.1.logx) are
        ''' shown with their log, not on their own.
        ''' </summary>
        Public Shared Function ResolveLogs(ByVal appDescr As RadixApplicationDescription) As LogInfo()
            Dim logs As New List(Of LogInfo)
            Dim paths As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

            Try
                AddLog(logs, paths, HostServiceLog.Instance.LogName, HostServiceLog.Instance.LogFilePath)
            Catch
                ' An unconfigured host log is left out.
            End Try

            Dim folders As New List(Of String)
            folders.Add(ConfigSettings.DefaultLogFolder)
            For Each key As String In ConfigurationManager.AppSettings.AllKeys
                If key.EndsWith("." & ConfigSettings.LogFolderSetting, StringComparison.OrdinalIgnoreCase) Then
                    Dim logName As String = key.Substring(0, key.Length - ConfigSettings.LogFolderSetting.Length - 1)
                    folders.Add(ConfigSettings.ReadLogFolder(logName))
                End If
            Next
            For Each folder As String In folders
                If Directory.Exists(folder) Then
                    For Each filePath As String In Directory.GetFiles(folder, "*.logx")
                        Dim name As String = Path.GetFileNameWithoutExtension(filePath)
                        If Not IsRolledFile(name) Then AddLog(logs, paths, name, filePath)
                    Next
                End If
            Next

            Dim installsFolder As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, Install.Installer.InstallSubFolder)
            If Directory.Exists(installsFolder) Then
                For Each installFolder As String In Directory.GetDirectories(installsFolder)
                    AddLog(logs, paths, "Install " & Path.GetFileName(installFolder), _
                           Path.Combine(installFolder, Install.Installer.InstallLogFileName & ".logx"))
                Next
            End If

            Return logs.ToArray()
        End Function

        ' A rolled-over file's name ends in a number: "ScanLog.2".
        Private Shared Function IsRolledFile(ByVal name As String) As Boolean
            Dim dot As Integer = name.LastIndexOf("."c)
            Dim number As Integer
            Return dot > 0 AndAlso Integer.TryParse(name.Substring(dot + 1), number)
        End Function

        Private Shared Sub AddLog(ByVal logs As List(Of LogInfo), ByVal paths As HashSet(Of String), ByVal name As String, ByVal filePath As String)
            If String.IsNullOrEmpty(filePath) OrElse Not IO.File.Exists(filePath) Then Return
            If paths.Add(Path.GetFullPath(filePath)) Then
                logs.Add(New LogInfo(name, Path.GetFullPath(filePath)))
            End If
        End Sub

    End Class
End Namespace
