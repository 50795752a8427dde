' Models one folder of an install definition tree and works out its deployment action, sync option
' and include mode from three places: its own setting, a linked folder in an inherited package,
' and its parent chain. Setters store only the folder's own value. The Check...Changed methods
' then recompute the resolved value, compare it with a cached copy and pass the re-check down to
' children, so events fire only on real changes. Sync overrides live in a nested keyed collection
' whose Changed event bubbles up into the folder's OnChanged. Copy methods build trimmed trees for
' installing or storing, and the source and inheritance links decide which items survive
' RemoveUnsupportedItems.
Option Compare Text

Imports ELBEFEN.Dravimex.Hosting.Service.Install.FileSys
Imports ELBEFEN.Dravimex.Coms.Serialization

Namespace Install.Definition
	''' <summary>
	''' Each setting has three layers: the own field, the value resolved through InheritedFolder
	''' (the Base... properties), and the value resolved through Parent (the public properties). The
	''' _final... fields cache that last layer.
	''' </summary>
	Public Class DefinitionFolder
		Inherits Folder

#Region " Class Members "

		Public Event DeploymentActionChanged As EventHandler	            ' Occurs when the final deployment action changes for this folder (post inheritence).
		Public Event FolderSyncOptionChanged As EventHandler	            ' Occurs when the final folder sync option changes for this folder (post inheritence).
		''' <summary>
		''' Raised from OnInstallModeChanged after every child folder and file has re-checked its
		''' own install mode.
		''' </summary>
		Public Event InstallModeChanged As EventHandler

		''' <summary>
		''' Filled through Sources; a non-empty list is enough on its own for
		''' IsFolderSupportedStandalone to keep the folder.
		''' </summary>
		Private _sourceFolders As List(Of Folder)                           ' List of current source folders this folder exists in (when merging dependencies)
		''' <summary>
		''' Set by SetInheritedFolder and cleared by ClearSources. The Base... properties fall back
		''' to this link's own-or-inherited values when the local field is left at Default.
		''' </summary>
		Private _inheritedFolder As DefinitionFolder						' If folder is from an inherited install package, refers to the corresponding folder in the inherited install package.

		Private _deployAction As DeploymentActions                          ' Controls the default behavior when deploying a folder.
		''' <summary>
		''' Compared by CheckDeploymentActionChanged against a freshly resolved value, so
		''' DeploymentActionChanged fires only when the resolved action actually moves.
		''' </summary>
		Private _finalDeployAction As DeploymentActions						' Final deployment action based on inheritence.

		Private _syncOption As SyncOptions		                            ' Controls the how files/folders in the target will be compared against the install source
		''' <summary>
		''' Plays the same caching role for CheckFolderSyncOptionChanged.
		''' </summary>
		Private _finalSyncOption As SyncOptions								' Final folder sync option - accounting for root folder options.

		Private _manuallyCreated As Boolean									' True if the folder was manually created in the designer.
		Private _installMode As InstallIncludeModes							' Controls whether to include or exclude the folder and its children when creating the installer.
		''' <summary>
		''' Plays the same caching role for CheckInstallModeChanged.
		''' </summary>
		Private _finalInstallMode As InstallIncludeModes					' Final include/exclude setting after inheritence.

		''' <summary>
		''' Stays Nothing until the first read of SyncOverrides or a load with at least one
		''' override. Both paths attach SyncOverrides_Changed, so edits inside the collection mark
		''' this folder changed.
		''' </summary>
		Private _syncOverrides As SyncOverrideCollection					' Child folder/file overrides to the sync options

#End Region

#Region " Implementation Versioning "

		''' <summary>
		''' Writes only the folder's own fields, never the resolved or inherited values. The order
		''' here must match OnDeserialize exactly, and a missing collection is written as a count of
		''' zero.
		''' </summary>
		Protected Overrides Sub OnSerialize(ByVal writer As ISerializationWriter)
			MyBase.OnSerialize(writer)

			writer.WriteEnumValue(_deployAction)
			writer.WriteEnumValue(_syncOption)
			writer.WriteBoolean(_manuallyCreated)
			writer.WriteEnumValue(_installMode)

			If _syncOverrides Is Nothing Then
				writer.WritePositiveInteger(0)
			Else
				writer.WritePositiveInteger(_syncOverrides.Count)
				For Each item As SyncOverride In _syncOverrides
					writer.WriteSerializableAbstractObject(item)
				Next
			End If
		End Sub

		Protected Overrides Sub OnDeserialize(ByVal reader As ISerializationReader)
			MyBase.OnDeserialize(reader)

			_deployAction = reader.ReadEnumValue(Of DeploymentActions)
			_syncOption = reader.ReadEnumValue(Of SyncOptions)
			_manuallyCreated = reader.ReadBoolean
			_installMode = reader.ReadEnumValue(Of InstallIncludeModes)

			' A zero count leaves the collection unset; SyncOverrides creates an empty one on
			' first access.
			Dim count As Integer = reader.ReadPositiveInteger
			If count = 0 Then
				_syncOverrides = Nothing
			Else
				_syncOverrides = New SyncOverrideCollection(Me)
				' The handler is attached before the items are added, so each Add below passes
				' through the collection's Changed event into OnChanged.
				AddHandler _syncOverrides.Changed, AddressOf SyncOverrides_Changed

				For i As Integer = 0 To count - 1
					_syncOverrides.Add(reader.ReadSerializableAbstractObject(Of SyncOverride))
				Next
			End If
		End Sub

        ''' <summary>
        ''' Seeds the cached resolved values from the loaded fields before the base completes. A
        ''' later Check...Changed then compares against the loaded state and does not fire for
        ''' values that were already in place.
        ''' </summary>
        Protected Friend Overrides Sub OnDeserialized()
            _finalDeployAction = DeploymentAction
            _finalSyncOption = FolderSyncOption
            _finalInstallMode = InstallMode
            MyBase.OnDeserialized()
        End Sub


#End Region

#Region " Constructors "

		Protected Friend Sub New()
			Me.New(Nothing)
		End Sub

		Public Sub New(ByVal name As String)
			MyBase.New(name)
			' New instances are stamped with the current implementation version for the
			' serializer.
			SerializationVersion = CurrentImplementationVersion
		End Sub

#End Region

#Region " Copy "

		''' <summary>
		''' Copies the resolved own-or-inherited values into the copy's own fields, so the copy
		''' keeps those settings without any InheritedFolder link. The final... caches are seeded
		''' from the copy itself, which has no parent yet, so they reflect only those base values
		''' until it is attached.
		''' </summary>
		Private Function CreateShallowCopy() As DefinitionFolder
			Dim folder As New DefinitionFolder(Name)
			folder._deployAction = BaseDeploymentAction
			folder._finalDeployAction = folder.DeploymentAction
			folder._syncOption = BaseFolderSyncOption
			folder._finalSyncOption = folder.FolderSyncOption

			folder._manuallyCreated = _manuallyCreated
			folder._installMode = BaseInstallMode
			folder._finalInstallMode = folder.InstallMode

			' Note: _inheritedFolder is set in SetInheritedFolder
			Return folder
		End Function

		''' <summary>
		''' Rebuilds the subtree without any child whose resolved InstallMode is Exclude. The
		''' resolved mode also picks up an excluded parent, so an excluded folder takes its whole
		''' subtree with it. The folder this is called on is copied whatever its own mode.
		''' </summary>
		Friend Function CreateInstallCopy() As DefinitionFolder
            Dim folder As DefinitionFolder = CreateShallowCopy()
			folder._syncOverrides = SyncOverrideCollection.CreateInstallCopy(Me, _syncOverrides)

			For Each child As DefinitionFolder In Folders
				If child.InstallMode <> InstallIncludeModes.Exclude Then
                    Dim newChild As DefinitionFolder = child.CreateInstallCopy()
					' Assigning Parent is what attaches the copy under the new folder; the copy is
					' not added to any list here directly.
					newChild.Parent = folder
				End If
			Next

			For Each file As DefinitionFile In Files
                If file.InstallMode <> InstallIncludeModes.Exclude Then
                    Dim newChild As DefinitionFile = file.CreateInstallCopy()
                    newChild.Parent = folder
				End If
			Next

			Return folder
		End Function

		''' <summary>
		''' Keeps only children whose subtree differs from defaults somewhere, so an unchanged
		''' folder survives only as the path down to a changed descendant. Sync overrides are
		''' filtered the same way by the collection's storage copy.
		''' </summary>
		Public Function CreateStorageCopy() As DefinitionFolder
			Dim folder As DefinitionFolder = CreateShallowCopy()
			folder._syncOverrides = SyncOverrideCollection.CreateStorageCopy(Me, _syncOverrides)

			For Each child As DefinitionFolder In Folders
				If child.HasChangesFromDefaults() Then
					Dim newChild As DefinitionFolder = child.CreateStorageCopy()
					newChild.Parent = folder
				End If
			Next

			For Each file As DefinitionFile In Files
				If file.HasChangesFromDefaults() Then
					Dim newChild As DefinitionFile = file.CreateStorageCopy()
					newChild.Parent = folder
				End If
			Next

			Return folder
		End Function

		''' <summary>
		''' Checks whether a folder has any changed setting (that is, when storing, it would get
		''' a value differing from the default).
		''' </summary>
		Friend Function HasChangesFromDefaults() As Boolean
			' Nothing here is each enum's zero value, so any own setting other than zero, or the
			' manual creation flag, counts as a change. Inherited values never count, since only
			' the own fields are tested.
			If _deployAction <> Nothing OrElse _
			   _syncOption <> Nothing OrElse _
			   _manuallyCreated <> False OrElse _
			   _installMode <> Nothing Then
				Return True
			End If

			For Each folder As DefinitionFolder In Me.Folders
				If folder.HasChangesFromDefaults Then Return True
			Next

			For Each file As DefinitionFile In Me.Files
				If file.HasChangesFromDefaults Then Return True
			Next

			' Reading SyncOverrides creates an empty collection if none exists yet; an empty one
			' adds nothing to the result.
			For Each override As SyncOverride In Me.SyncOverrides
				If override.HasChangesFromDefaults Then Return True
			Next

			Return False
		End Function

#End Region

#Region " Definition Folder Properties "

		' Wrap the base Parent object so that this class can have a narrower type.
		Public Shadows Property Parent() As DefinitionFolder
			Get
				' CType throws InvalidCastException if the base parent is a Folder that is not a
				' DefinitionFolder; children built through CreateFolder are DefinitionFolder.
				Return CType(MyBase.Parent, DefinitionFolder)
			End Get
			Set(ByVal value As DefinitionFolder)
				MyBase.Parent = value
			End Set
		End Property

		<System.ComponentModel.Browsable(True)> _
		<System.ComponentModel.Category("Item Info")> _
		Public ReadOnly Property IsInherited() As Boolean
			Get
				Return (Me.InheritedFolder IsNot Nothing)
			End Get
		End Property

		' Refers to the corresponding DefinitionFolder in an inherited install where this was inherited from.
		<System.ComponentModel.Browsable(False)> _
		Public ReadOnly Property InheritedFolder() As DefinitionFolder
			Get
				Return _inheritedFolder
			End Get
		End Property

		''' <summary>
		''' Requires a non-null argument. Walks the inherited folder's tree in step with this one:
		''' each inherited child folder and file is matched by name through GetFolder or GetFile
		''' (passing True) and linked recursively, so the local tree mirrors the inherited one.
		''' </summary>
		Friend Sub SetInheritedFolder(ByVal inheritedFolder As DefinitionFolder)
			_inheritedFolder = inheritedFolder
			Dim folder As DefinitionFolder			' Temp variable to hold clone folder

			For Each item As DefinitionFolder In inheritedFolder.Folders
				folder = CType(GetFolder(item.Name, True), DefinitionFolder)
				folder.SetInheritedFolder(item)
			Next

			Dim file As DefinitionFile				' Temp variable to hold clone file

			For Each item As DefinitionFile In inheritedFolder.Files
				file = CType(GetFile(item.Name, True), DefinitionFile)
				file.SetInheritedFile(item)
			Next

			Dim existingOverride As SyncOverride

			' Overrides are matched on the Target@Filters key. A match gets the inheritance link;
			' otherwise a new override wrapping the inherited one is added, which is not manually
			' created and so is supported only through that link.
			For Each item As SyncOverride In _inheritedFolder.SyncOverrides
				existingOverride = Me.SyncOverrides.FindByKey(item.Target, item.Filters)

				If existingOverride Is Nothing Then
					Me.SyncOverrides.Add(New SyncOverride(item))
				Else
					existingOverride.SetInheritedOverride(item)
				End If
			Next
		End Sub

#End Region

#Region " IInstallFolder "

		<System.ComponentModel.Category("(Install Settings)")> _
		<System.ComponentModel.Description("Controls the action taken during the install process. These actions are inherited from parent folders." & vbCrLf & _
		 "NoReplace: The file/folder is only copied from the install source if it does not exist in the target folder." & vbCrLf & _
		 "Delete: The file/folder is deleted from the target folder. This is mainly used for manually created files and folders." & vbCrLf & _
		 "Install: The file/folder is installed from the source normally. This is the default action.")> _
		Public Overridable Property DeploymentAction() As DeploymentActions
			Get
				' Resolution order: a Delete anywhere up the parent chain wins outright, then this
				' folder's own or inherited action, then the parent's resolved action, then
				' Default. Example: own NoReplace under a parent resolving to Install gives
				' NoReplace, but the same folder under a parent resolving to Delete gives Delete.
				Dim parentAction As DeploymentActions = DeploymentActions.Default

				If Not Parent Is Nothing Then
					parentAction = Parent.DeploymentAction
					If parentAction = DeploymentActions.Delete Then Return DeploymentActions.Delete
				End If

				Dim baseAction As DeploymentActions = Me.BaseDeploymentAction
				If baseAction <> DeploymentActions.Default Then Return baseAction

				If parentAction <> DeploymentActions.Default Then Return parentAction
				Return DeploymentActions.Default
			End Get

			Set(ByVal value As DeploymentActions)
				' Only the own field is stored here. CheckDeploymentActionChanged then works out
				' whether the resolved value moved and cascades the re-check to children.
				If _deployAction <> value Then
					_deployAction = value
					CheckDeploymentActionChanged()
					OnChanged()
				End If
			End Set
		End Property

		''' <summary>
		''' Returns the own value if set, otherwise the inherited folder's own-or-inherited value,
		''' walking down the chain of inherited packages. Parents are not consulted here.
		''' </summary>
		Private ReadOnly Property BaseDeploymentAction() As DeploymentActions
			Get
				If _deployAction <> DeploymentActions.Default Then Return _deployAction

				If Not InheritedFolder Is Nothing Then
					Dim baseAction As DeploymentActions = InheritedFolder.BaseDeploymentAction
					If baseAction <> DeploymentActions.Default Then Return baseAction
				End If

				Return DeploymentActions.Default
			End Get
		End Property

		''' <summary>
		''' ShouldSerialize and Reset pairs follow the designer naming convention. Reset goes
		''' through the public setter, so events and OnChanged still fire.
		''' </summary>
		Protected Function ShouldSerializeDeploymentAction() As Boolean
			Return _deployAction <> DeploymentActions.Default
		End Function

		Protected Sub ResetDeploymentAction()
			Me.DeploymentAction = DeploymentActions.Default
		End Sub

		''' <summary>
		''' Children are re-checked only when this folder's resolved action changed, because theirs
		''' can only change through it. A Delete set on an ancestor therefore reaches every
		''' descendant file and folder in one pass.
		''' </summary>
		Protected Sub CheckDeploymentActionChanged()
			Dim action As DeploymentActions = Me.DeploymentAction

			If action <> _finalDeployAction Then
				_finalDeployAction = action

				For Each item As DefinitionFolder In Me.Folders
					item.CheckDeploymentActionChanged()
				Next

				For Each item As DefinitionFile In Me.Files
					item.CheckDeploymentActionChanged()
				Next

				OnDeploymentActionChanged()
			End If
		End Sub

		Protected Overridable Sub OnDeploymentActionChanged()
			RaiseEvent DeploymentActionChanged(Me, EventArgs.Empty)
		End Sub

		<System.ComponentModel.Description("Controls how child files and folders are synced with the install. This applies to files and folders that exist in the target directory, but not in the install source. This setting is inherited by child folders. This setting can be overriden using the FolderSyncOverrides collection." & vbCrLf & _
		 "SyncFilesOnly: Files in the target directory must match exactly with those in the install source. Files on the target but not in the install will be deleted." & vbCrLf & _
		 "SyncAll: Files and child folders in the target directory must match exactly with those in the install source. Items on the target but not in the install will be deleted." & vbCrLf & _
		 "NoSync: No comparison is made between the target and install source and therefore all files or child folders on the target but not in the source will remain intact.")> _
		<System.ComponentModel.Category("(Install Settings)")> _
		Public Overridable Property FolderSyncOption() As SyncOptions
			Get
				' Unlike DeploymentAction, nothing from the parent forces a value here. The own or
				' inherited option wins, and the parent's resolved option applies only when both
				' are Default. Example: own Default and inherited NoSync under a SyncAll parent
				' resolves to NoSync.
				Dim selfAction As SyncOptions = Me.BaseFolderSyncOption
				If selfAction <> SyncOptions.Default Then Return selfAction

				If Not Parent Is Nothing Then
					Dim parentAction As SyncOptions = Parent.FolderSyncOption
					If parentAction <> SyncOptions.Default Then Return parentAction
				End If

				Return SyncOptions.Default
			End Get

			Set(ByVal value As SyncOptions)
				If _syncOption <> value Then
					_syncOption = value
					CheckFolderSyncOptionChanged()
					OnChanged()
				End If
			End Set
		End Property

		Private ReadOnly Property BaseFolderSyncOption() As SyncOptions
			Get
				If _syncOption <> SyncOptions.Default Then Return _syncOption

				If Not InheritedFolder Is Nothing Then
					Dim baseAction As SyncOptions = InheritedFolder.BaseFolderSyncOption
					If baseAction <> SyncOptions.Default Then Return baseAction
				End If

				Return SyncOptions.Default
			End Get
		End Property

		Protected Function ShouldSerializeFolderSyncOption() As Boolean
			Return _syncOption <> SyncOptions.Default
		End Function

		Protected Sub ResetFolderSyncOption()
			Me.FolderSyncOption = SyncOptions.Default
		End Sub

		Protected Sub CheckFolderSyncOptionChanged()
			Dim value As SyncOptions = Me.FolderSyncOption

			If value <> _finalSyncOption Then
				_finalSyncOption = value

				' Only child folders are re-checked here; files take no part in this cascade.
				For Each item As DefinitionFolder In Me.Folders
					item.CheckFolderSyncOptionChanged()
				Next

				OnFolderSyncOptionChanged()
			End If
		End Sub

		Protected Overridable Sub OnFolderSyncOptionChanged()
			RaiseEvent FolderSyncOptionChanged(Me, EventArgs.Empty)
		End Sub

		<System.ComponentModel.Category("(Install Settings)")> _
		<System.ComponentModel.Description("Controls the content that will be deployed in the installation package.")> _
		Public Property InstallMode() As InstallIncludeModes
			Get
				' Same shape as DeploymentAction, with Exclude as the forcing value. An excluded
				' parent chain excludes everything below; otherwise the own or inherited mode wins
				' over the parent's.
				Dim parentMode As InstallIncludeModes = InstallIncludeModes.Default

				If Not Parent Is Nothing Then
					parentMode = Parent.InstallMode
					If parentMode = InstallIncludeModes.Exclude Then
						Return InstallIncludeModes.Exclude
					End If
				End If

				Dim baseMode As InstallIncludeModes = Me.BaseInstallMode
				If baseMode <> InstallIncludeModes.Default Then
					Return baseMode
				End If

				If parentMode <> InstallIncludeModes.Default Then
					Return parentMode
				End If

				Return InstallIncludeModes.Default
			End Get

			Set(ByVal value As InstallIncludeModes)
				If _installMode <> value Then
					_installMode = value

					' For a folder whose parent chain may be excluded, EnsureParentInclude is
					' asked to flip the parent to Include before this folder's resolved mode is
					' re-checked, so the new Include can take effect.
					If _installMode = InstallIncludeModes.Include AndAlso Not Parent Is Nothing Then
						Parent.EnsureParentInclude()
					End If

					CheckInstallModeChanged()
					OnChanged()
				End If
			End Set
		End Property

		Private ReadOnly Property BaseInstallMode() As InstallIncludeModes
			Get
				If _installMode <> InstallIncludeModes.Default Then Return _installMode

				If Not InheritedFolder Is Nothing Then
					Dim baseMode As InstallIncludeModes = InheritedFolder.BaseInstallMode
					If baseMode <> InstallIncludeModes.Default Then Return baseMode
				End If

				Return InstallIncludeModes.Default
			End Get
		End Property

		Protected Function ShouldSerializeInstallMode() As Boolean
			Return _installMode <> InstallIncludeModes.Default
		End Function

		Protected Sub ResetInstallMode()
			Me.InstallMode = InstallIncludeModes.Default
		End Sub

		''' <summary>
		''' Unlike the other two checks, the cascade to children lives in OnInstallModeChanged, so a
		''' subclass overriding it must call the base to keep children in step.
		''' </summary>
		Protected Sub CheckInstallModeChanged()
			Dim value As InstallIncludeModes = Me.InstallMode

			If value <> _finalInstallMode Then
				_finalInstallMode = value
				OnInstallModeChanged()
			End If
		End Sub

		''' <summary>
		''' Exposes the own field without resolution, letting EnsureParentInclude tell children with
		''' no own setting from those set explicitly.
		''' </summary>
		Friend ReadOnly Property InternalInstallMode() As InstallIncludeModes
			Get
				Return _installMode
			End Get
		End Property

		Protected Overridable Sub OnInstallModeChanged()
			For Each item As DefinitionFolder In Me.Folders
				item.InternalParentInstallModeChanged()
			Next

			For Each item As DefinitionFile In Me.Files
				item.InternalParentInstallModeChanged()
			Next

			RaiseEvent InstallModeChanged(Me, EventArgs.Empty)
		End Sub

		''' <summary>
		''' Opens an excluded folder just enough for one child. Siblings with no own setting are
		''' first pinned to Exclude so they stay out once this folder becomes Include. Setting
		''' Include here then recurses to the next parent through the InstallMode setter. Example:
		''' excluded A has children B (Default) and C (just set to Include); B becomes Exclude
		''' explicitly, A becomes Include, and only C resolves to included.
		''' </summary>
		Friend Sub EnsureParentInclude()
			If Me.InstallMode = InstallIncludeModes.Exclude Then
				For Each folder As DefinitionFolder In Folders
					If folder.InternalInstallMode = InstallIncludeModes.Default Then
						folder.InstallMode = InstallIncludeModes.Exclude
					End If
				Next

				For Each file As DefinitionFile In Files
					If file.InternalInstallMode = InstallIncludeModes.Default Then
						file.InstallMode = InstallIncludeModes.Exclude
					End If
				Next

				Me.InstallMode = InstallIncludeModes.Include
			End If
		End Sub

		Friend Sub InternalParentInstallModeChanged()
			Me.CheckInstallModeChanged()
		End Sub

#End Region

#Region " Utility "

		''' <summary>
		''' Every resolved setting depends on the parent chain, so all three are re-checked after a
		''' move, raising events where the resolved value changed.
		''' </summary>
		Protected Overrides Sub OnParentChanged()
			MyBase.OnParentChanged()
			Me.CheckDeploymentActionChanged()
			Me.CheckFolderSyncOptionChanged()
			Me.CheckInstallModeChanged()
		End Sub

		<System.ComponentModel.Category("Item Info")> _
		<System.ComponentModel.Browsable(True)> _
		Public ReadOnly Property ManuallyCreated() As Boolean
			Get
				Return _manuallyCreated
			End Get
		End Property

		''' <summary>
		''' One-way: nothing in this class clears the flag, and once set the folder is always
		''' supported and always counted as changed from defaults.
		''' </summary>
		Public Sub SetManuallyCreated()
			_manuallyCreated = True
			OnChanged()
		End Sub

		<System.ComponentModel.Description("Provides a way to override the FolderSyncOption setting based on file or folder filters. " & _
		 "All overrides are inherited by child folders. Only a single matching override is used. The matching process starts by searching the current folder's overrides and moves to the parent, and then its parent, and so on.")> _
		<System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Content)> _
		<System.ComponentModel.Category("(Install Settings)")> _
		Public ReadOnly Property SyncOverrides() As SyncOverrideCollection
			Get
				' Created on first access so callers can enumerate without null checks; reading
				' the property therefore changes state for a folder that has no collection yet.
				If _syncOverrides Is Nothing Then
					_syncOverrides = New SyncOverrideCollection(Me)
					AddHandler _syncOverrides.Changed, AddressOf SyncOverrides_Changed
				End If

				Return _syncOverrides
			End Get
		End Property

		Private Sub SyncOverrides_Changed(ByVal sender As Object, ByVal e As EventArgs)
			OnChanged()
		End Sub

		''' <summary>
		''' Nearest folder wins: the first match in this folder's collection order is returned. Only
		''' if none matches does the search move up to the parent, then its parent. Nothing means no
		''' override applies anywhere up the chain.
		''' </summary>
		Public Overridable Function FindFileSyncOverride(ByVal fileName As String) As SyncOverride
			For Each item As SyncOverride In Me.SyncOverrides
				If item.IsFileMatch(fileName) Then Return item
			Next

			If Not Parent Is Nothing Then
				Return Parent.FindFileSyncOverride(fileName)
			End If

			Return Nothing
		End Function

		Public Overridable Function FindFolderSyncOverride(ByVal folderName As String) As SyncOverride
			For Each item As SyncOverride In Me.SyncOverrides
				If item.IsFolderMatch(folderName) Then Return item
			Next

			If Not Parent Is Nothing Then
				Return Parent.FindFolderSyncOverride(folderName)
			End If

			Return Nothing
		End Function

		' Returns the final deployment action to take given that a file with filename will be compared against the current folder.
		Public Function GetFileDeploymentAction(ByVal fileName As String) As DeploymentActions
			' Starts from Install, which leaves the item in place. For a file the definition
			' knows, its own resolved action is returned and overrides are not consulted.
			Dim action As DeploymentActions = DeploymentActions.Install
			Dim file As DefinitionFile = CType(Me.Files.Item(fileName), DefinitionFile)

			' Example: an unlisted file app.log in a folder resolving to SyncFilesOnly starts as
			' Delete. If an override matching *.log with action Install is found here or in an
			' ancestor, the result is Install. An override whose action is the enum's zero value
			' leaves the result unchanged.
			If file Is Nothing Then
				' Project does not contain the file - Determine SyncOption as to whether to leave the file as is or delete it.
				If Me.FolderSyncOption = SyncOptions.SyncAll OrElse Me.FolderSyncOption = SyncOptions.SyncFilesOnly Then
					action = DeploymentActions.Delete
				End If

				' Check for any file filter overrides.
				Dim [override] As SyncOverride = FindFileSyncOverride(fileName)
				If Not [override] Is Nothing AndAlso [override].OverrideAction <> Nothing Then action = [override].OverrideAction
			Else
				' Project contains the file. Return the override DeploymentAction.
				action = file.DeploymentAction
			End If

			Return action
		End Function

		' Returns the final deployment action to take given that a folder with folderName will be compared against the current folder.
		Public Function GetFolderDeploymentAction(ByVal folderName As String) As DeploymentActions
			Dim action As DeploymentActions = DeploymentActions.Install
			Dim folder As DefinitionFolder = CType(Me.Folders.Item(folderName), DefinitionFolder)

			' For folders only SyncAll deletes unlisted items; under SyncFilesOnly an unlisted
			' child folder stays Install unless an override says otherwise.
			If folder Is Nothing Then
				' Project does not contain the folder - Determine SyncOption as to whether to leave the folder as is or delete it.
				If Me.FolderSyncOption = SyncOptions.SyncAll Then action = DeploymentActions.Delete

				' Check for any folder filter overrides.
				Dim [override] As SyncOverride = FindFolderSyncOverride(folderName)
				If Not [override] Is Nothing AndAlso [override].OverrideAction <> Nothing Then action = [override].OverrideAction
			Else
				' Project contains the folder. Return the override DeploymentAction.
				action = folder.DeploymentAction
			End If

			Return action
		End Function

		''' <summary>
		''' Unlinks the whole subtree, overrides included, from merge sources and inherited
		''' counterparts. Afterwards only manual creation keeps items supported until new links are
		''' made through Sources and SetInheritedFolder.
		''' </summary>
		Friend Sub ClearSources()
			If Not _sourceFolders Is Nothing Then _sourceFolders.Clear()

			_inheritedFolder = Nothing
			For Each item As DefinitionFolder In Folders
				item.ClearSources()
			Next

			For Each item As DefinitionFile In Files
				item.ClearSources()
			Next

			For Each item As SyncOverride In SyncOverrides
				item.ClearSources()
			Next
		End Sub

		''' <summary>
		''' Children are pruned bottom-up: each child folder trims its own subtree first, so its
		''' IsSupported reflects only the children that survived. The index advances only when an
		''' item stays, because detaching an item through Parent = Nothing takes it out of this list
		''' and the next item moves into the same index.
		''' </summary>
		Friend Sub RemoveUnsupportedItems()
			' Remove any children that are no longer supported.
			Dim index As Integer = 0
			Dim item As DefinitionFolder

			While index < Folders.Count
				item = CType(Folders(index), DefinitionFolder)
				item.RemoveUnsupportedItems()

				If Not item.IsSupported Then
					item.Parent = Nothing
				Else
					index += 1
				End If
			End While

			index = 0
			Dim file As DefinitionFile
			While index < Files.Count
				file = CType(Files(index), DefinitionFile)

				If Not file.IsSupported Then
					file.Parent = Nothing
				Else
					index += 1
				End If
			End While

			index = 0
			Dim overrideItem As SyncOverride
			While index < SyncOverrides.Count
				overrideItem = SyncOverrides(index)

				If Not overrideItem.IsSupported Then
					' Unsupported overrides are neither manual nor inherited, so RemoveAt never
					' reaches the collection's ban on removing inherited overrides.
					SyncOverrides.RemoveAt(index)
				Else
					index += 1
				End If
			End While
		End Sub

		Protected Friend Overridable ReadOnly Property IsSupported() As Boolean
			Get
				' A folder with no link of its own is still kept while any descendant or override
				' is supported, so it can serve as the path to that item.
				Return IsFolderSupportedStandalone OrElse HasSupportedChildren()
			End Get
		End Property

		' Indicates whether this folder is supported assuming all its children were removed.
		Protected Overridable ReadOnly Property IsFolderSupportedStandalone() As Boolean
			Get
				Return (_sourceFolders IsNot Nothing AndAlso _sourceFolders.Count > 0) OrElse _
				  _inheritedFolder IsNot Nothing OrElse _
				  _manuallyCreated
			End Get
		End Property

		Protected Overridable Function HasSupportedChildren() As Boolean
			For Each item As DefinitionFolder In Folders
				If item.IsSupported Then Return True
			Next

			For Each item As DefinitionFile In Files
				If item.IsSupported Then Return True
			Next

			For Each item As SyncOverride In SyncOverrides
				If item.IsSupported Then Return True
			Next

			Return False
		End Function

		' Override these to enforce a custom {real} type for the File and Folder children.
		Protected Overrides Function CreateFile(ByVal name As String) As FileSys.File
			' Children made by these factories are Definition types, which is what the
			' DefinitionFolder and DefinitionFile casts elsewhere in this class rely on.
			Return New DefinitionFile(name)
		End Function

		Protected Overrides Function CreateFolder(ByVal name As String) As FileSys.Folder
			Return New DefinitionFolder(name)
		End Function

		''' <summary>
		''' Created lazily so callers can append merge sources; IsFolderSupportedStandalone counts
		''' only a non-empty list.
		''' </summary>
		Friend ReadOnly Property Sources() As IList(Of Folder)
			Get
				If _sourceFolders Is Nothing Then
					_sourceFolders = New List(Of Folder)
				End If

				Return _sourceFolders
			End Get
		End Property

#End Region

#Region " SyncOverride "

		''' <summary>
		''' One filter-based exception to a folder's sync option. Its Target and Filters form the
		''' key that its collection keeps unique. When linked to an inherited override, Target and
		''' Filters come from that override and cannot be set, while OverrideAction can still be
		''' changed locally.
		''' </summary>
		<System.Serializable()> _
		<System.ComponentModel.DesignTimeVisible(False)> _
		Public Class SyncOverride
			Inherits System.ComponentModel.Component
			Implements ISerializableEx

#Region " SyncOverride Members "

			Public Shadows Event Changed As EventHandler
			Private _parent As SyncOverrideCollection
			Public Const DefaultFilter As String = "*.*"

			Private _target As Targets
			Private _filters As String()
			Private _overrideAction As DeploymentActions
			Private _inheritedOverride As SyncOverride

			Protected SerializationVersion As Integer
			''' <summary>
			''' Starts True, so overrides made through the public constructors count as manual; the
			''' inheriting constructor clears it and deserialization reads the stored value.
			''' </summary>
			Private _manuallyCreated As Boolean = True

#End Region

#Region " Constructors "

			Public Sub New()
			End Sub

			Public Sub New(ByVal target As Targets, ByVal filters As String, ByVal overrideAction As DeploymentActions)
				_target = target
				' Filters goes through the parsing setter; with no parent yet, the uniqueness
				' check has nothing to consult.
				Me.Filters = filters
				_overrideAction = overrideAction
				SerializationVersion = CurrentImplementationVersion
			End Sub

			Friend Sub New(ByVal inheritedOverride As SyncOverride)
				Me.New()
				' Copies the raw target and filter array so the collection key can be formed,
				' though the getters read through the link anyway. Not being manual, such an
				' override is supported only by the link.
				_inheritedOverride = inheritedOverride
				_target = _inheritedOverride._target
				_filters = _inheritedOverride._filters
				_manuallyCreated = False
			End Sub

#End Region

#Region " Implementation Versioning "

			Protected Overridable ReadOnly Property CurrentImplementationVersion() As Integer
				Get
					Return 1
				End Get
			End Property

#End Region

#Region " Serialization "

			Private Sub Serialize(ByVal writer As SerializationWriter, ByVal state As Object) Implements ISerializableEx.Serialize
				OnSerialize(writer)
			End Sub

			''' <summary>
			''' Writes version, target, filter count and strings, action and the manual flag, in the
			''' order OnDeserialize reads them; an empty or missing filter array is written as count
			''' zero. The parent and the inherited link are not written.
			''' </summary>
			Protected Overridable Sub OnSerialize(ByVal writer As ISerializationWriter)
				writer.WritePositiveInteger(SerializationVersion)
				writer.WriteEnumValue(_target)

				If _filters Is Nothing OrElse _filters.Length = 0 Then
					writer.WritePositiveInteger(0)
				Else
					writer.WritePositiveInteger(_filters.Length)
					For Each filter As String In _filters
						writer.WriteString(filter)
					Next
				End If

				writer.WriteEnumValue(_overrideAction)
				writer.WriteBoolean(_manuallyCreated)
			End Sub

			Private Sub Deserialize(ByVal reader As SerializationReader, ByVal state As Object) Implements ISerializableEx.Deserialize
				OnDeserialize(reader)
			End Sub

			Protected Overridable Sub OnDeserialize(ByVal reader As ISerializationReader)
				SerializationVersion = reader.ReadPositiveInteger()
				_target = reader.ReadEnumValue(Of Targets)

				Dim count As Integer = reader.ReadPositiveInteger
				' A zero count leaves _filters as Nothing, so an empty array saved earlier comes
				' back as Nothing; both read as DefaultFilter.
				If count > 0 Then
					ReDim _filters(count - 1)
					For i As Integer = 0 To count - 1
						_filters(i) = reader.ReadString
					Next
				End If

				_overrideAction = reader.ReadEnumValue(Of DeploymentActions)
				_manuallyCreated = reader.ReadBoolean
			End Sub

			Protected Friend Overridable Sub OnDeserialized()
			End Sub

			''' <summary>
			''' Inherited overrides with no local action count as unchanged, so storage copies leave
			''' them out; a local action or manual creation keeps them.
			''' </summary>
			Friend Function HasChangesFromDefaults() As Boolean
				Return _manuallyCreated OrElse _overrideAction <> Nothing
			End Function

			''' <summary>
			''' Produces an override with no inherited link or parent. The filter array is shared
			''' with the source, since arrays are references.
			''' </summary>
			Friend Function CreateCopy() As SyncOverride
				Dim copy As New SyncOverride()
				copy._target = _target
				copy._filters = _filters
				copy._overrideAction = _overrideAction
				copy._manuallyCreated = _manuallyCreated

				Return copy
			End Function

#End Region

#Region " Parent "

			Public ReadOnly Property Parent() As SyncOverrideCollection
				Get
					Return _parent
				End Get
			End Property

			''' <summary>
			''' Attaching to a second collection while still owned by another throws; passing
			''' Nothing detaches.
			''' </summary>
			Friend Sub SetParent(ByVal parent As SyncOverrideCollection)
				If Not parent Is Nothing AndAlso _
				   Not _parent Is Nothing AndAlso _
				   Not _parent Is parent Then
					Throw New InvalidOperationException()
				End If

				_parent = parent
			End Sub

			''' <summary>
			''' The collection both vets the key and, on approval, moves its index entry to the new
			''' key, so the caller must assign right after this check.
			''' </summary>
			Private Sub CheckApproveKeyChange(ByVal target As Targets, ByVal filters As String)
				If Not Parent Is Nothing AndAlso Not Parent.ApproveKeyChange(Me, target, filters) Then
					Throw New InvalidOperationException("Another override already exists with the same target and filter.")
				End If
			End Sub

#End Region

#Region " SyncOverride Properties "

			<System.ComponentModel.Category("(Install Settings)")> _
			<System.ComponentModel.Description("Controls whether the override applies to files, folders, or both.")> _
			Public Overridable Property Target() As Targets
				Get
					' Inherited overrides report the inherited target; the local field is ignored
					' for them.
					If Not InheritedOverride Is Nothing Then
						Return InheritedOverride.Target
					End If

					Return _target
				End Get

				Set(ByVal value As Targets)
					If Not InheritedOverride Is Nothing Then Throw New InvalidOperationException("The target cannot be changed for inherited overrides.")

					' Check collection for uniqueness.
					Me.CheckApproveKeyChange(value, Me.Filters)

					_target = value
					OnChanged(EventArgs.Empty)
				End Set
			End Property

			''' <summary>
			''' Joins with semicolons. Null or empty yields DefaultFilter, so two overrides with no
			''' filters share the same key text.
			''' </summary>
			Private Function GetFilterText(ByVal filters As String()) As String
				If Not filters Is Nothing AndAlso filters.Length > 0 Then
					Return String.Join(";", filters)
				End If

				Return DefaultFilter
			End Function

			<System.ComponentModel.Description("The filters used to match against file/folder names in the install target directory. Wildcards are allowed (i.e. ""*.dl?""). Multiple filters can be entered separated by colon (i.e. ""*.log;*.txt"").")> _
			<System.ComponentModel.DefaultValue(SyncOverride.DefaultFilter)> _
			<System.ComponentModel.Category("(Install Settings)")> _
			Public Overridable Property Filters() As String
				Get
					If Not InheritedOverride Is Nothing Then
						Return InheritedOverride.Filters
					End If

					Return GetFilterText(_filters)
				End Get

				Set(ByVal value As String)
					If Not InheritedOverride Is Nothing Then Throw New InvalidOperationException("The filter cannot be changed for inherited overrides.")

					' Parse value to _filters.
					Dim filters As String() = Nothing

					' Parsing example: " *.log ; ;*.TXT " splits on semicolons, trims each token
					' and drops the blank one, giving {"*.log", "*.TXT"}. Empty input, or exactly
					' *.* after trimming (compared case-insensitively), stores Nothing. Input of
					' only spaces leaves an empty array, which also reads back as DefaultFilter.
					If String.IsNullOrEmpty(value) OrElse value.Trim = DefaultFilter Then
						filters = Nothing
					Else
						Dim tokens As String() = value.Split(";"c)
                        Dim list As New List(Of String)(tokens.Length)

                        For i As Integer = 0 To tokens.Length - 1
                            Dim item As String = tokens(i).Trim

                            If Not String.IsNullOrEmpty(item) Then
                                If (item.Contains("/") OrElse item.Contains("\")) Then Throw New ArgumentException("The filter cannot contain slashes.")
                                list.Add(item)
                            End If
                        Next

                        filters = list.ToArray
                    End If

					' The key is checked on the normalized text, so "*.log;*.txt" and " *.log
					' ;*.txt" collide as the same key.
					Me.CheckApproveKeyChange(Me.Target, GetFilterText(filters))
					_filters = filters
					OnChanged(EventArgs.Empty)
				End Set
			End Property

			<System.ComponentModel.Browsable(False)> _
			Friend Overridable ReadOnly Property FilterArray() As String()
				Get
					If Not InheritedOverride Is Nothing Then
						Return InheritedOverride.FilterArray
					End If

					Dim filters As String() = _filters
					If Not filters Is Nothing AndAlso filters.Length > 0 Then Return filters
					Return New String() {DefaultFilter}		' No filters of its own reads as the default filter, as Filters shows it
				End Get
			End Property

			<System.ComponentModel.Category("(Install Settings)")> _
			<System.ComponentModel.Description("The deployment action to take should the override match a file/folder in the target directory." & vbCrLf & _
			"Default: This reverts the behavior back to that controlled by the FolderSyncOption setting in the current folder or its parent. This should mainly be used to cancel an override filter specified by a parent or inherited folder." & vbCrLf & _
			"NoReplace: Not applicable." & vbCrLf & _
			"Delete: The file/folder will be deleted." & vbCrLf & _
			"Install: The file/folder on the target is left alone.")> _
			Public Overridable Property OverrideAction() As DeploymentActions
				Get
					' A local non-Default action beats the inherited one, so a derived package can
					' change an inherited override's effect without altering its key.
					If _overrideAction <> DeploymentActions.Default Then
						Return _overrideAction
					End If

					If Not Me.InheritedOverride Is Nothing Then
						Return Me.InheritedOverride.OverrideAction
					End If

					Return DeploymentActions.Default
				End Get

				Set(ByVal value As DeploymentActions)
					If _overrideAction <> value Then
						_overrideAction = value
						OnChanged(EventArgs.Empty)
					End If
				End Set
			End Property

#End Region

#Region " Category Matching "

			Public Function IsFileMatch(ByVal fileName As String) As Boolean
				' Files match when Target is the enum's zero value or FileAndFolders; folders need
				' Folders or FileAndFolders, so a zero target applies to files only.
				If Me.Target = Nothing OrElse Me.Target = Targets.FileAndFolders Then
					If IsFilterMatch(fileName) Then Return True
				End If

				Return False
			End Function

			Public Function IsFolderMatch(ByVal folderName As String) As Boolean
				If Me.Target = Targets.Folders OrElse Me.Target = Targets.FileAndFolders Then
					If IsFilterMatch(folderName) Then Return True
				End If

				Return False
			End Function

			''' <summary>
			''' Like follows Option Compare Text, so matching ignores case and the wildcards *, ?, #
			''' and bracket lists apply. An override without filters of its own matches by DefaultFilter.
			''' </summary>
			Private Function IsFilterMatch(ByVal name As String) As Boolean
				Dim filterList As String() = FilterArray

				If Not filterList Is Nothing Then
					For Each filter As String In filterList
						' Example: "Trace.LOG" matches the filter "*.log"; one matching filter is
						' enough.
						If name Like filter Then Return True
					Next
				End If

				Return False
			End Function

#End Region

#Region " Sources "

            Friend ReadOnly Property IsSupported() As Boolean
                Get
                    ' Supported if manual or still linked to an inherited override; ClearSources
                    ' removes the link, leaving only the manual flag.
                    Return _manuallyCreated OrElse Not _inheritedOverride Is Nothing
                End Get
            End Property

            Friend Sub ClearSources()
				_inheritedOverride = Nothing
			End Sub

			<System.ComponentModel.Browsable(False)> _
			Public ReadOnly Property InheritedOverride() As SyncOverride
				Get
					Return _inheritedOverride
				End Get
			End Property

			Friend Sub SetInheritedOverride(ByVal inheritedOverride As SyncOverride)
				_inheritedOverride = inheritedOverride
			End Sub

#End Region

#Region " Standard Overrides "

			Public Overrides Function GetHashCode() As Integer
				' The hash is taken from the ToString text, so it follows the current filters,
				' target and action and changes whenever any of them is edited.
				Return Me.ToString.GetHashCode
			End Function

			Public Overrides Function ToString() As String
				Dim str As New System.Text.StringBuilder()
				str.Append("{ ")

				If String.IsNullOrEmpty(Me.Filters) Then
					str.Append("Empty")
				Else
					str.Append(Me.Filters)
					str.Append(", Applies To: ")
					str.Append(Me.Target.ToString)
					str.Append(", Action: ")
					str.Append(Me.OverrideAction.ToString)
				End If

				str.Append(" }")

				Return str.ToString
			End Function

#End Region

#Region " Event Wrappers "

			Protected Overridable Sub OnChanged(ByVal e As EventArgs)
				RaiseEvent Changed(Me, e)
			End Sub

#End Region

		End Class

		''' <summary>
		''' Pairs the ordered Collection with a case-insensitive SortedList keyed by
		''' "Target@Filters" text, which enforces uniqueness and backs FindByKey. Adding, replacing,
		''' removing and clearing keep both in step, and item Changed events bubble out through this
		''' collection's Changed.
		''' </summary>
		<System.Serializable()> _
		Public Class SyncOverrideCollection
			Inherits Collections.ObjectModel.Collection(Of SyncOverride)

#Region " SyncOverrideCollection Members "

			Public Shadows Event Changed As EventHandler
			Private _parent As DefinitionFolder
			''' <summary>
			''' Key example: an override for Folders with filters *.log;*.tmp is indexed as
			''' "Folders@*.log;*.tmp", and the comparer treats "Folders@*.LOG;*.tmp" as the same
			''' key.
			''' </summary>
			Private _list As SortedList(Of String, SyncOverride)
			''' <summary>
			''' Nesting depth of suppression; above zero, OnChanged only records in
			''' _needsChangedNotice that a notice is owed.
			''' </summary>
			Private _suppressChangeNotice As Integer
			Private _needsChangedNotice As Boolean

			' Supports creating a copy for inheriting.
			Friend Shared Function CreateInstallCopy(ByVal parent As DefinitionFolder, ByVal collectionToCopy As SyncOverrideCollection) As SyncOverrideCollection
				' A folder that never created its collection yields Nothing here, which the copy
				' leaves unset until first access.
				If collectionToCopy Is Nothing Then Return Nothing

				Dim copy As New SyncOverrideCollection(parent)

				For Each item As SyncOverride In collectionToCopy
					copy.Add(item.CreateCopy())
				Next

				Return copy
			End Function

			Friend Shared Function CreateStorageCopy(ByVal parent As DefinitionFolder, ByVal collectionToCopy As SyncOverrideCollection) As SyncOverrideCollection
				If collectionToCopy Is Nothing Then Return Nothing

				Dim copy As New SyncOverrideCollection(parent)

				For Each item As SyncOverride In collectionToCopy
					If item.HasChangesFromDefaults Then
						copy.Add(item.CreateCopy())
					End If
				Next

				Return copy
			End Function

#End Region

#Region " Construction "

			Friend Sub New(ByVal parent As DefinitionFolder)
				_parent = parent
				_list = New SortedList(Of String, SyncOverride)(StringComparer.OrdinalIgnoreCase)
			End Sub

#End Region

#Region " Key Lookup "

			''' <summary>
			''' Refuses a key owned by a different item. On approval the item's entry moves from its
			''' current key to the new one, but only if the index holds it under that old key, so
			''' items not yet in this collection are left alone. Example: changing filters from
			''' *.log to *.txt moves a Folders entry from "Folders@*.log" to "Folders@*.txt" before
			''' the setter stores the new filters.
			''' </summary>
			Friend Function ApproveKeyChange(ByVal itemBeingChanged As SyncOverride, ByVal target As Targets, ByVal filters As String) As Boolean
				Dim existingItem As SyncOverride = Nothing
				Dim key As String = GetKey(target, filters)

				If _list.TryGetValue(key, existingItem) Then
					If Not existingItem Is itemBeingChanged Then Return False
				End If

				' The approved key replaces the item's current one, because the caller assigns it next.
				Dim oldKey As String = GetKey(itemBeingChanged)
				If _list.TryGetValue(oldKey, existingItem) AndAlso existingItem Is itemBeingChanged Then
					_list.Remove(oldKey)
					_list(key) = itemBeingChanged
				End If

				Return True
			End Function

			Friend Function FindByKey(ByVal target As Targets, ByVal filters As String) As SyncOverride
				Dim item As SyncOverride = Nothing
				_list.TryGetValue(GetKey(target, filters), item)
				Return item
			End Function

			Private Function GetKey(ByVal item As SyncOverride) As String
				Return GetKey(item.Target, item.Filters)
			End Function

			Private Function GetKey(ByVal target As Targets, ByVal filters As String) As String
				Return target.ToString + "@" + filters
			End Function

#End Region

#Region " Collection Members "

			Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As SyncOverride)
				' Check if key already exists.
				If _list.ContainsKey(GetKey(item)) Then
					' A default-keyed duplicate is made unique by rewriting its filter to *.1, *.2
					' and so on. The item is not yet attached to this collection, so the loop
					' checks the index itself. Any other duplicate throws.
					If item.Target = Nothing AndAlso item.Filters = SyncOverride.DefaultFilter Then
						' If the item is the default, then previous default overrides must have been deleted.
						' Simply increment the default filter until a unique key is found.
						Dim tag As Integer = 1

						Do
							item.Filters = "*." + tag.ToString
							tag += 1
						Loop While _list.ContainsKey(GetKey(item))
					Else
						' Cannot add multiple overrides set to the same target and filter
						Throw New InvalidOperationException("An item with the same target and filter already exists.")
					End If
				End If

				' SetParent runs first, so an item owned by another collection throws before
				' either list changes. The suppression turns the change notice into a single raise
				' when it ends.
				SuppressChangeNotice()
				Try
					item.SetParent(Me)
					_list.Add(GetKey(item), item)
					MyBase.InsertItem(index, item)
					AddHandler item.Changed, AddressOf Child_Changed

					OnChanged()
				Finally
					ResumeChangeNotice()
				End Try
			End Sub

			Protected Overrides Sub RemoveItem(ByVal index As Integer)
				SuppressChangeNotice()
				Try
					Dim item As SyncOverride = Items(index)
					' Inherited overrides are fixed in place. The throw comes before any list is
					' touched, so no change notice is owed.
					If Not item.InheritedOverride Is Nothing Then Throw New InvalidOperationException("Inherited overrides cannot be removed.")

					MyBase.RemoveItem(index)
					item.SetParent(Nothing)
					_list.Remove(GetKey(item))
					RemoveHandler item.Changed, AddressOf Child_Changed

					OnChanged()
				Finally
					ResumeChangeNotice()
				End Try
			End Sub

			Protected Overrides Sub SetItem(ByVal index As Integer, ByVal item As SyncOverride)
				SuppressChangeNotice()
				Try
					Dim itemOld As SyncOverride = Items(index)
					' Replacing keeps the index in step by dropping the old key before adding the
					' new one, so putting an item back into its own slot works. SetParent(Nothing)
					' is skipped in that case, so the item stays owned.
					If Not itemOld.InheritedOverride Is Nothing Then Throw New InvalidOperationException("Inherited overrides cannot be removed.")

					item.SetParent(Me)
					_list.Remove(GetKey(itemOld))
					_list.Add(GetKey(item), item)
					MyBase.SetItem(index, item)
					RemoveHandler itemOld.Changed, AddressOf Child_Changed
					AddHandler item.Changed, AddressOf Child_Changed

					If Not itemOld Is item Then itemOld.SetParent(Nothing)

					OnChanged()
				Finally
					ResumeChangeNotice()
				End Try
			End Sub

			''' <summary>
			''' Clearing keeps inherited overrides in place. Each RemoveAt nests a further
			''' suppression, so however many items go, Changed is raised once when the outer
			''' suppression ends. Example: items manual, inherited, manual leave only the inherited
			''' one.
			''' </summary>
			Protected Overrides Sub ClearItems()
				SuppressChangeNotice()
				Try
					Dim index As Integer = 0
					While index < Count
						' Only remove non-inherited items.
						With Items(index)
							If .InheritedOverride Is Nothing Then
								RemoveAt(index)
							Else
								index += 1
							End If
						End With
					End While
				Finally
					ResumeChangeNotice()
				End Try
			End Sub

#End Region

#Region " Change Notification "

			Private Sub SuppressChangeNotice()
				_suppressChangeNotice += 1
			End Sub

			''' <summary>
			''' The last resume raises the owed notice, if any; inner resumes leave the counter
			''' above zero and raise nothing.
			''' </summary>
			Private Sub ResumeChangeNotice()
				_suppressChangeNotice -= 1
				If _suppressChangeNotice = 0 AndAlso _needsChangedNotice Then
					OnChanged()
				End If
			End Sub

			Private Sub OnChanged()
				If _suppressChangeNotice <= 0 Then
					_needsChangedNotice = False
					RaiseEvent Changed(Me, EventArgs.Empty)
				Else
					_needsChangedNotice = True
				End If
			End Sub

			''' <summary>
			''' Edits to a member override reach the owning folder through this collection's Changed
			''' event.
			''' </summary>
			Private Sub Child_Changed(ByVal sender As Object, ByVal e As EventArgs)
				OnChanged()
			End Sub

#End Region

		End Class

#End Region

	End Class
End Namespace
