' Shows the subfolders and files of one DefinitionFolder as a list, lets the user pick an entry,
' open folders, go up to the parent and toggle install exclusion, and shows the picked entry (or
' the folder itself) in a property grid. When a FolderTreeView is attached, the tree's selected
' folder drives FolderInView, and navigation here is pushed back into the tree; a suppress flag
' stops that write-back during the first sync. Selection notifications pass through a nesting hold
' counter, so reloading the list raises SelectionChanged at most once, after the reload. List
' items subscribe to their model's InstallModeChanged and must be detached before the list is
' cleared.
Imports ELBEFEN.Dravimex.Core2.IO
Imports ELBEFEN.Dravimex.Tools.IO
Imports ELBEFEN.Dravimex.Tools.Settings
Imports System.IO
Namespace Install.Definition.UI
Public Class FolderListView
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' List entry for a subfolder that restyles itself whenever the folder's install mode changes:
    ''' gray text and the disabled icon when excluded, black text and the normal icon otherwise.
    ''' </summary>
    Private Class FolderListItem
        Inherits ListViewItem

        Public ReadOnly Folder As DefinitionFolder

        Public Sub New(ByVal sourceFolder As DefinitionFolder)
            Me.Folder = sourceFolder
            Me.Text = Folder.Name
            ' The style is applied before the handler is attached, so the item looks right from
            ' the moment it is created.
            SetUIState()
            AddHandler Folder.InstallModeChanged, AddressOf Folder_InstallModeChanged
        End Sub

        Private Sub Folder_InstallModeChanged(ByVal sender As Object, ByVal e As EventArgs)
            SetUIState()
        End Sub

        ''' <summary>
        ''' LoadItems calls this before clearing the list, so the folder's event no longer points at
        ''' an item that has been thrown away.
        ''' </summary>
        Friend Sub Detach()
            RemoveHandler Folder.InstallModeChanged, AddressOf Folder_InstallModeChanged
        End Sub

        Private Sub SetUIState()

            If Folder.InstallMode = InstallIncludeModes.Exclude Then
                Me.ForeColor = Color.Gray
                Me.ImageKey = "folder_dis"
            Else
                Me.ForeColor = Color.Black
                Me.ImageKey = "folder"
            End If

        End Sub

    End Class

    ''' <summary>
    ''' Returns the extension with a leading dot, or an empty string when there is none, for example
    ''' "setup.exe" gives ".exe" and "README" gives "". The same key is used by EnsureIconLoaded to
    ''' add images and by FileListItem to pick them, so both must agree.
    ''' </summary>
    Private Shared Function GetExtension(ByVal file As DefinitionFile) As String
        Dim ext As String = Path.GetExtension(file.Name)
        If String.IsNullOrEmpty(ext) Then Return String.Empty
        Return If(ext.StartsWith("."), ext, "." & ext)
    End Function

    Private Class FileListItem
        Inherits ListViewItem

        Public ReadOnly File As DefinitionFile

        ''' <summary>
        ''' Worked out once in the constructor; if the file is renamed later, the icon key does not
        ''' follow.
        ''' </summary>
        Private _extension As String

        Public Sub New(ByVal sourceFile As DefinitionFile)
            Me.File = sourceFile
            Me.Text = File.Name
            _extension = GetExtension(sourceFile)
            SetUIState()
            AddHandler File.InstallModeChanged, AddressOf File_InstallModeChanged
        End Sub

        Private Sub File_InstallModeChanged(ByVal sender As Object, ByVal e As EventArgs)
            SetUIState()
        End Sub

        Friend Sub Detach()
            RemoveHandler File.InstallModeChanged, AddressOf File_InstallModeChanged
        End Sub

        ''' <summary>
        ''' Chooses the image key from the extension, adding "_dis" when the file is excluded;
        ''' ".dll" excluded gives ".dll_dis", and a file with no extension uses "file" or
        ''' "file_dis". LoadItems calls EnsureIconLoaded before creating the item, so these keys are
        ''' already in ListImages.
        ''' </summary>
        Private Sub SetUIState()

            If File.InstallMode = InstallIncludeModes.Exclude Then
                Me.ForeColor = Color.Gray
                If String.IsNullOrEmpty(_extension) Then
                    Me.ImageKey = "file_dis"
                Else
                    Me.ImageKey = _extension & "_dis"
                End If
            Else
                Me.ForeColor = Color.Black
                If String.IsNullOrEmpty(_extension) Then
                    Me.ImageKey = "file"
                Else
                    Me.ImageKey = _extension
                End If
            End If

        End Sub

    End Class


    Public Sub New()
        InitializeComponent()
        ' Repaints the whole control on resize so the border drawn in OnPaint follows the new
        ' size.
        Me.SetStyle(ControlStyles.ResizeRedraw, True)

        ' Fixed keys for extension-less files and for folders, each with a grayed copy; extension
        ' keys always start with a dot, so they cannot clash with these.
        ListImages.Images.Add("file", Global.ELBEFEN.Dravimex.Hosting.Service.Properties.Resources._new)
        ListImages.Images.Add("file_dis", ToolStripRenderer.CreateDisabledImage(Global.ELBEFEN.Dravimex.Hosting.Service.Properties.Resources._new))
        ListImages.Images.Add("folder", Global.ELBEFEN.Dravimex.Hosting.Service.Properties.Resources.folder5)
        ListImages.Images.Add("folder_dis", ToolStripRenderer.CreateDisabledImage(Global.ELBEFEN.Dravimex.Hosting.Service.Properties.Resources.folder5))

    End Sub

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        MyBase.OnLoad(e)
        ' Nothing is loaded in the designer, so the toolbar state is only set up at run time.
        If Not Me.DesignMode Then
            SetUIState()
        End If
    End Sub

    Private _folderView As FolderTreeView

    ''' <summary>
    ''' Moves the event subscriptions from the old tree to the new one and takes over the new tree's
    ''' selected folder; setting Nothing empties the list.
    ''' </summary>
    Public Property FolderView() As FolderTreeView
        Get
            Return _folderView
        End Get
        Set(ByVal value As FolderTreeView)

            If _folderView IsNot Nothing Then
                RemoveHandler _folderView.SelectedFolderChanged, AddressOf _folderView_SelectedFolderChanged
                RemoveHandler _folderView.InstallContentReset, AddressOf _folderView_InstallContentReset
            End If

            _folderView = value

            If _folderView IsNot Nothing Then

                ' FolderInView would otherwise write the same folder straight back into the tree
                ' it was just read from.
                _suppressFolderViewUpdate = True
                Try
                    FolderInView = _folderView.SelectedFolder
                Finally
                    _suppressFolderViewUpdate = False
                End Try

                AddHandler _folderView.SelectedFolderChanged, AddressOf _folderView_SelectedFolderChanged
                AddHandler _folderView.InstallContentReset, AddressOf _folderView_InstallContentReset

            Else

                FolderInView = Nothing

            End If

        End Set
    End Property

    ''' <summary>
    ''' A content reset in the tree reloads the list through Refresh, which also restores the
    ''' selected entry.
    ''' </summary>
    Private Sub _folderView_InstallContentReset(ByVal sender As Object, ByVal e As EventArgs)
        Refresh()
    End Sub

    Private Sub _folderView_SelectedFolderChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        FolderInView = FolderView.SelectedFolder
    End Sub

    Private _folderInView As DefinitionFolder

    <System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibility( _
        System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public Property FolderInView() As DefinitionFolder
        Get
            Return _folderInView
        End Get
        Set(ByVal value As DefinitionFolder)
            HoldSelectionChangeEvents()
            Try
                _folderInView = value
                LoadItems()

                ' Keeps an attached tree on the same folder, except during the first sync in the
                ' FolderView setter.
                If Not _suppressFolderViewUpdate AndAlso FolderView IsNot Nothing Then
                    FolderView.SelectedFolder = FolderInView
                End If
            Finally
                ResumeSelectionChangeEvents()
            End Try
            SetUIState()
            OnFolderViewChanged()
        End Set
    End Property

    Public Event FolderViewChanged As EventHandler
    Protected Overridable Sub OnFolderViewChanged()
        RaiseEvent FolderViewChanged(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' True only while the FolderView setter reads the tree's current folder.
    ''' </summary>
    Private _suppressFolderViewUpdate As Boolean

    ''' <summary>
    ''' Reloads the items and selects again the entry for the object that was selected before. The
    ''' match is by reference, because the list items themselves are rebuilt. If that object is no
    ''' longer in the folder, nothing is selected, and ResumeSelectionChangeEvents reports the
    ''' change.
    ''' </summary>
    Public Overrides Sub Refresh()
        ' Read before LoadItems, because clearing the list can change the tracked selection.
        Dim selFileOrFolder As Object = _selectedFileOrFolder

        HoldSelectionChangeEvents()
        Try

            MyBase.Refresh()
            LoadItems()

            If selFileOrFolder IsNot Nothing Then

                Dim item As ListViewItem = Nothing
                If TypeOf selFileOrFolder Is DefinitionFolder Then
                    item = FindItem(DirectCast(selFileOrFolder, DefinitionFolder))
                ElseIf TypeOf selFileOrFolder Is DefinitionFile Then
                    item = FindItem(DirectCast(selFileOrFolder, DefinitionFile))
                End If

                If item IsNot Nothing Then
                    item.Selected = True
                End If

            End If

        Finally
            ResumeSelectionChangeEvents()
        End Try
        SetUIState()
    End Sub

    ''' <summary>
    ''' Nesting depth of the holds; _selectionChanged records that the selection moved while a hold
    ''' was active, so the event can be raised when the last hold ends.
    ''' </summary>
    Private _holdSelectionChangeEvents As Integer
    Private _selectionChanged As Boolean

    ''' <summary>
    ''' Rebuilds the list with subfolders first and then files, inside BeginUpdate/EndUpdate so the
    ''' list is redrawn once.
    ''' </summary>
    Private Sub LoadItems()
        FolderList.BeginUpdate()
        Try

            For Each oldItem As ListViewItem In FolderList.Items
                If TypeOf oldItem Is FolderListItem Then
                    CType(oldItem, FolderListItem).Detach()
                ElseIf TypeOf oldItem Is FileListItem Then
                    CType(oldItem, FileListItem).Detach()
                End If
            Next
            FolderList.Items.Clear()

            If FolderInView IsNot Nothing Then

                Dim pi1 As FolderListItem
                For Each sf As DefinitionFolder In FolderInView.Folders
                    pi1 = New FolderListItem(sf)
                    FolderList.Items.Add(pi1)
                Next

                Dim pi2 As FileListItem
                For Each sf As DefinitionFile In FolderInView.Files
                    ' Adds the image for this extension before the item that uses its key is
                    ' created.
                    EnsureIconLoaded(sf)
                    pi2 = New FileListItem(sf)
                    FolderList.Items.Add(pi2)
                Next

            End If

        Finally
            FolderList.EndUpdate()
        End Try
    End Sub

    ''' <summary>
    ''' Matches the buttons and the property grid to the current folder and selection. With no
    ''' folder everything is disabled and the grid panel is collapsed. Otherwise the exclude button
    ''' shows the selected entry's mode and is disabled when nothing is selected. The grid shows the
    ''' selected entry, or the folder itself, and is only reassigned when the object differs, so it
    ''' is not reset without need.
    ''' </summary>
    Private Sub SetUIState()
        If FolderInView Is Nothing Then
            ParentSelectBtn.Enabled = False
            InstallExcludeBtn.Enabled = False
            NewFileBtn.Enabled = False
            NewFolderBtn.Enabled = False
            SplitPanel.Panel2Collapsed = True

        Else
            ParentSelectBtn.Enabled = FolderInView.Parent IsNot Nothing
            InstallExcludeBtn.Enabled = True
            If SelectedFolder IsNot Nothing Then
                InstallExcludeBtn.Checked = (SelectedFolder.InstallMode = InstallIncludeModes.Exclude)
            ElseIf SelectedFile IsNot Nothing Then
                InstallExcludeBtn.Checked = (SelectedFile.InstallMode = InstallIncludeModes.Exclude)
            Else
                InstallExcludeBtn.Enabled = False
            End If

            NewFileBtn.Enabled = True
            NewFolderBtn.Enabled = True
            If _selectedFileOrFolder Is Nothing Then
                If PropGrid.SelectedObject IsNot FolderInView Then PropGrid.SelectedObject = FolderInView
            ElseIf Not PropGrid.SelectedObject Is _selectedFileOrFolder Then
                PropGrid.SelectedObject = _selectedFileOrFolder
            End If

            SplitPanel.Panel2Collapsed = False
        End If

    End Sub

    ''' <summary>
    ''' Only the outermost hold clears the pending flag, so changes recorded by inner holds are
    ''' kept.
    ''' </summary>
    Private Sub HoldSelectionChangeEvents()
        If _holdSelectionChangeEvents = 0 Then _selectionChanged = False
        _holdSelectionChangeEvents += 1
    End Sub

    ''' <summary>
    ''' When the last hold ends, ResetSelection compares the list's selection with the tracked one
    ''' and raises any change it finds or any change that was deferred.
    ''' </summary>
    Private Sub ResumeSelectionChangeEvents()
        _holdSelectionChangeEvents -= 1
        If _holdSelectionChangeEvents = 0 Then ResetSelection()
    End Sub

    ''' <summary>
    ''' Runs on every list selection change and when the last hold ends. A different object
    ''' (compared by reference) becomes the tracked selection; the event is raised at once, or
    ''' recorded if a hold is active. If the object did not change but a change was recorded and no
    ''' hold is active, the deferred event is raised now. So if the selection leaves an entry and
    ''' returns to it during a hold, exactly one SelectionChanged follows.
    ''' </summary>
    Private Sub ResetSelection()
        Dim fileOrFolder As Object = SelectedFileOrFolder

        If fileOrFolder IsNot _selectedFileOrFolder Then
            SetSelectedFileOrFolder(fileOrFolder)
            If _holdSelectionChangeEvents > 0 Then
                _selectionChanged = True
            Else
                OnSelectionChanged()
            End If

        ElseIf _holdSelectionChangeEvents = 0 AndAlso _selectionChanged Then
            _selectionChanged = False
            OnSelectionChanged()
        End If

    End Sub

    Private _selectedFileOrFolder As Object
    ''' <summary>
    ''' Moves the property-change subscriptions from the old tracked object to the new one; folders
    ''' also report FolderSyncOptionChanged. Setting the same object again changes nothing.
    ''' </summary>
    Private Sub SetSelectedFileOrFolder(ByVal value As Object)
        If _selectedFileOrFolder IsNot value Then
            If _selectedFileOrFolder IsNot Nothing Then

                If TypeOf _selectedFileOrFolder Is DefinitionFolder Then
                    With DirectCast(_selectedFileOrFolder, DefinitionFolder)
                        RemoveHandler .DeploymentActionChanged, AddressOf SelectedPropertyChanged
                        RemoveHandler .FolderSyncOptionChanged, AddressOf SelectedPropertyChanged
                        RemoveHandler .InstallModeChanged, AddressOf SelectedPropertyChanged
                    End With
                ElseIf TypeOf _selectedFileOrFolder Is DefinitionFile Then
                    With DirectCast(_selectedFileOrFolder, DefinitionFile)
                        RemoveHandler .DeploymentActionChanged, AddressOf SelectedPropertyChanged
                        RemoveHandler .InstallModeChanged, AddressOf SelectedPropertyChanged
                    End With
                End If

            End If

            _selectedFileOrFolder = value

            If _selectedFileOrFolder IsNot Nothing Then
                If TypeOf _selectedFileOrFolder Is DefinitionFolder Then
                    With DirectCast(_selectedFileOrFolder, DefinitionFolder)
                        AddHandler .DeploymentActionChanged, AddressOf SelectedPropertyChanged
                        AddHandler .FolderSyncOptionChanged, AddressOf SelectedPropertyChanged
                        AddHandler .InstallModeChanged, AddressOf SelectedPropertyChanged
                    End With
                ElseIf TypeOf _selectedFileOrFolder Is DefinitionFile Then
                    With DirectCast(_selectedFileOrFolder, DefinitionFile)
                        AddHandler .DeploymentActionChanged, AddressOf SelectedPropertyChanged
                        AddHandler .InstallModeChanged, AddressOf SelectedPropertyChanged
                    End With
                End If
            End If

        End If
    End Sub

    ''' <summary>
    ''' Keeps the exclude button and the grid up to date when the tracked object changes, whether
    ''' the change comes from the grid or from the exclude toggle.
    ''' </summary>
    Private Sub SelectedPropertyChanged(ByVal sender As Object, ByVal e As EventArgs)
        SetUIState()
        PropGrid.Refresh()
    End Sub

    Public Event SelectionChanged As EventHandler

    Protected Overridable Sub OnSelectionChanged()
        SetUIState()
        RaiseEvent SelectionChanged(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Linear search by reference; returns Nothing when no item wraps this file.
    ''' </summary>
    Private Function FindItem(ByVal file As DefinitionFile) As ListViewItem
        For Each item As ListViewItem In FolderList.Items
            If TypeOf item Is FileListItem AndAlso CType(item, FileListItem).File Is file Then Return item
        Next
        Return Nothing
    End Function

    Private Function FindItem(ByVal folder As DefinitionFolder) As ListViewItem
        For Each item As ListViewItem In FolderList.Items
            If TypeOf item Is FolderListItem AndAlso CType(item, FolderListItem).Folder Is folder Then Return item
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The first selected index, or -1; the setter clears the selection and selects only an index
    ''' inside the list's range, so an out-of-range value leaves nothing selected.
    ''' </summary>
    Private Property SelectedIndex() As Integer
        Get
            If FolderList.SelectedIndices.Count > 0 Then Return FolderList.SelectedIndices(0)
            Return -1
        End Get
        Set(ByVal value As Integer)
            FolderList.SelectedIndices.Clear()
            If value >= 0 AndAlso value < FolderList.Items.Count Then FolderList.SelectedIndices.Add(value)
        End Set
    End Property

    Private ReadOnly Property SelectedItem() As ListViewItem
        Get
            Dim idx As Integer = SelectedIndex
            If idx >= 0 Then Return FolderList.Items(idx)
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Gives the DefinitionFolder or DefinitionFile of the first selected item, or Nothing.
    ''' </summary>
    Private ReadOnly Property SelectedFileOrFolder() As Object
        Get
            Dim item As ListViewItem = SelectedItem
            If item IsNot Nothing Then
                If TypeOf item Is FolderListItem Then
                    Return CType(item, FolderListItem).Folder
                ElseIf TypeOf item Is FileListItem Then
                    Return CType(item, FileListItem).File
                End If
            End If
            Return Nothing
        End Get
    End Property

    <System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibility( _
        System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property SelectedFolder() As DefinitionFolder
        Get
            Dim item As ListViewItem = SelectedItem
            If item IsNot Nothing AndAlso TypeOf item Is FolderListItem Then Return CType(item, FolderListItem).Folder
            Return Nothing
        End Get
    End Property

    <System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibility( _
            System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property SelectedFile() As DefinitionFile
        Get
            Dim item As ListViewItem = SelectedItem
            If item IsNot Nothing AndAlso TypeOf item Is FileListItem Then Return CType(item, FileListItem).File
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Loads the shell icon for an extension once per control and adds a grayed copy under the
    ''' "_dis" key. Files with no extension are skipped because they use the fixed "file" images.
    ''' </summary>
    Private Sub EnsureIconLoaded(ByVal file As DefinitionFile)
        Dim ext As String = GetExtension(file)

        If Not (String.IsNullOrEmpty(ext) OrElse ListImages.Images.ContainsKey(ext)) Then

            ' The icon and the bitmap made from it are disposed once they have been added to the
            ' list.
            Using fileIcon As Icon = PathUtils.GetFileIcon(file.Name, PathUtils.IconSize.Small, False)
                ListImages.Images.Add(ext, fileIcon)
                Using iconBitmap As Bitmap = fileIcon.ToBitmap
                    ListImages.Images.Add(ext & "_dis", ToolStripRenderer.CreateDisabledImage(iconBitmap))
                End Using
            End Using

        End If
    End Sub


    ''' <summary>
    ''' When a tree is attached, navigation goes through the tree, and the tree's
    ''' SelectedFolderChanged then updates FolderInView, so both views stay in step. Without a tree
    ''' the view changes directly. Errors are shown to the user instead of being raised.
    ''' </summary>
    Private Sub ParentFolderBtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ParentSelectBtn.Click
        Try
            If FolderInView IsNot Nothing AndAlso FolderInView.Parent IsNot Nothing Then
                If FolderView IsNot Nothing Then
                    FolderView.SelectedFolder = FolderInView.Parent
                Else
                    FolderInView = FolderInView.Parent
                End If

            End If
        Catch ex As Exception
            Utils.ShowError(Me.FindForm, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Double-clicking a folder opens it; double-clicking a file or empty space does nothing.
    ''' </summary>
    Private Sub FolderList_MouseDoubleClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles FolderList.MouseDoubleClick
        Try
            Dim item As ListViewItem = FolderList.GetItemAt(e.X, e.Y)
            If item IsNot Nothing AndAlso TypeOf item Is FolderListItem Then
                Dim item2 As FolderListItem = CType(item, FolderListItem)
                FolderInView = item2.Folder
            End If
        Catch ex As Exception
            Utils.ShowError(Me.FindForm, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Places the toolstrip at the top and the split panel below it, inset so the 1-pixel border
    ''' from OnPaint stays visible. With Width 200 the toolstrip is 198 wide at x=1 and the panel is
    ''' 196 wide at x=2.
    ''' </summary>
    Protected Overrides Sub OnLayout(ByVal e As System.Windows.Forms.LayoutEventArgs)
        MyBase.OnLayout(e)

        Dim sz As Size = ListToolstrip.GetPreferredSize(Size.Empty)
        ListToolstrip.SetBounds(1, 1, Me.Width - 2, sz.Height)
        SplitPanel.SetBounds(2, ListToolstrip.Bottom + 1, Me.Width - 4, Me.Height - (ListToolstrip.Bottom + 1) - 2)

    End Sub

    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        MyBase.OnPaint(e)
        Using borderPen As New Pen(UISettings.BorderColor)
            e.Graphics.DrawRectangle(borderPen, 0, 0, Me.Width - 1, Me.Height - 1)
        End Using
    End Sub

    ''' <summary>
    ''' SetUIState afterwards updates the button's checked state to the new install mode.
    ''' </summary>
    Private Sub InstallExcludeBtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles InstallExcludeBtn.Click
        Try
            If SelectedFolder IsNot Nothing Then
                UISettings.ToggleExclude(SelectedFolder)
            ElseIf SelectedFile IsNot Nothing Then
                UISettings.ToggleExclude(SelectedFile)
            End If
            SetUIState()
        Catch ex As Exception
            Utils.ShowError(Me.FindForm, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Every selection change in the list goes through ResetSelection, so changes made while a hold
    ''' is active are batched.
    ''' </summary>
    Private Sub FolderList_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FolderList.SelectedIndexChanged
        ResetSelection()
    End Sub


End Class
End Namespace
