' Holds shared text, a color and a toggle helper for the install definition UI. The constants give
' category names and long descriptions of deployment actions, include modes, folder sync options
' and sync overrides, with lines joined by a carriage return and line feed. The two ToggleExclude
' overloads apply the same rule to folders and to files: they flip an item into Exclude, or take
' it back out.
Imports System.ComponentModel
Imports System.IO
Imports ELBEFEN.Dravimex.Hosting.Service.Install

Namespace Install.Definition.UI
    Friend Module UISettings

        Public Const ItemInfoCategoryName As String = "Item Info"
        Public Const InstallSettingsCategoryName As String = "(Install Settings)"
        Public Const DeploymentActionDescription As String = _
                                    "Controls the action taken during the install process. These actions are inherited from parent folders." & Chr(13) & Chr(10) & _
                                    "NoReplace: The file/folder is only copied from the install source if it does not exist in the target folder." & Chr(13) & Chr(10) & _
                                    "Delete: The file/folder is deleted from the target folder. This is mainly used for manually created files and folders." & Chr(13) & Chr(10) & _
                                    "Install: The file/folder is installed from the source normally. This is the default action."
        Public Const InstallModeDescription As String = _
                                    "Controls the content that will be deployed in the installation package."

        Public Const FolderSyncOptionDescription As String = _
                                    "Controls how child files and folders are synced with the install. This applies to files and folders that exist in the target directory, but not in the install source. This setting is inherited by child folders. This setting can be overriden using the FolderSyncOverrides collection." & Chr(13) & Chr(10) & _
                                    "SyncFilesOnly: Files in the target directory must match exactly with those in the install source. Files on the target but not in the install will be deleted." & Chr(13) & Chr(10) & _
                                    "SyncAll: Files and child folders in the target directory must match exactly with those in the install source. Items on the target but not in the install will be deleted." & Chr(13) & Chr(10) & _
                                    "NoSync: No comparison is made between the target and install source and therefore all files or child folders on the target but not in the source will remain intact."

        Public Const SyncOverridesDescription As String = _
                                    "Provides a way to override the FolderSyncOption setting based on file or folder filters. All overrides are inherited by child folders. Only a single matching override is used. The matching process starts by searching the current folder's overrides and moves to the parent, and then its parent, and so on."

        Public Const SyncOverrideTargetDescription As String = _
                                    "Controls whether the override applies to files, folders, or both."

        Public Const SyncOverrideFiltersDescription As String = _
                                    "The filters used to match against file/folder names in the install target directory. Wildcards are allowed (i.e. ""*.dl?""). Multiple filters can be entered separated by colon (i.e. ""*.log;*.txt"")."

        ''' <summary>
        ''' In the text for override actions, Install leaves the target item alone and NoReplace has
        ''' no effect, which differs from what these actions mean for ordinary files and folders.
        ''' </summary>
        Public Const SyncOverrideActionDescription As String = _
                                    "The deployment action to take should the override match a file/folder in the target directory." & Chr(13) & Chr(10) & _
                                    "Default: This reverts the behavior back to that controlled by the FolderSyncOption setting in the current folder or its parent. This should mainly be used to cancel an override filter specified by a parent or inherited folder." & Chr(13) & Chr(10) & _
                                    "NoReplace: Not applicable." & Chr(13) & Chr(10) & _
                                    "Delete: The file/folder will be deleted." & Chr(13) & Chr(10) & _
                                    "Install: The file/folder on the target is left alone."




        ''' <summary>
        ''' Leaving Exclude first tries Default. If the property still reads Exclude after that
        ''' assignment, Include is set explicitly instead of keeping the Exclude value that was read
        ''' back.
        ''' </summary>
        Public Sub ToggleExclude(ByVal folder As DefinitionFolder)
            If (folder.InstallMode = InstallIncludeModes.Exclude) Then
                folder.InstallMode = InstallIncludeModes.Default
                ' Example: if reading InstallMode right after assigning Default returns Exclude, a
                ' second assignment sets Include. If it returns Include or Default, that value is
                ' kept.
                If (folder.InstallMode = InstallIncludeModes.Exclude) Then
                    folder.InstallMode = InstallIncludeModes.Include
                End If
            Else
                ' Any mode other than Exclude, including Default and Include, becomes Exclude when
                ' toggled.
                folder.InstallMode = InstallIncludeModes.Exclude
            End If
        End Sub

        ''' <summary>
        ''' Applies the same rule as the folder overload to a single file's InstallMode.
        ''' </summary>
        Public Sub ToggleExclude(ByVal file As DefinitionFile)
            If (file.InstallMode = InstallIncludeModes.Exclude) Then
                file.InstallMode = InstallIncludeModes.Default
                If (file.InstallMode = InstallIncludeModes.Exclude) Then
                    file.InstallMode = InstallIncludeModes.Include
                End If
            Else
                file.InstallMode = InstallIncludeModes.Exclude
            End If
        End Sub

        ''' <summary>
        ''' This is a ReadOnly field rather than a Const because Color is a structure, and a
        ''' structure cannot be declared as a constant.
        ''' </summary>
        Public ReadOnly BorderColor As Color = Color.Gray
    End Module
End Namespace
