' Shows an install definition's folder hierarchy in a tree and lets the user add, rename, delete
' and exclude folders through a toolstrip. Assigning InstallDefinition rebuilds every node from
' the install folder and subscribes to the definition's content resets. Each reset is answered by
' an in-place sync that keeps matching nodes, reorders them and prunes the rest. Tree selection
' flows through ResetSelectedFolder into a cached selected folder. A nesting counter holds back
' SelectedFolderChanged during bulk updates and raises it at most once when the outermost hold
' ends. Each FolderNode follows its folder's install mode until it is unhooked.
Imports System.ComponentModel

Namespace Install.Definition.UI

    Public Partial Class FolderTreeView
        Inherits UserControl

        Public Sub New()
            InitializeComponent()
            ' OnPaint draws a border around the whole client area, so the control is repainted in
            ' full on resize rather than only in newly exposed strips.
            Me.SetStyle(ControlStyles.ResizeRedraw, True)

            ' These image keys are the ones FolderNode.SetUIState ("folder", "folder_dis") and
            ' LoadTree ("install") assign, so renaming a key here breaks node icons.
            Me.TreeImages.Images.Add("folder", Global.ELBEFEN.Dravimex.Hosting.Service.Properties.Resources.folder5)
            ' A greyed copy of the folder icon, shown for folders whose install mode is Exclude.
            Me.TreeImages.Images.Add("folder_dis", ToolStripRenderer.CreateDisabledImage(Global.ELBEFEN.Dravimex.Hosting.Service.Properties.Resources.folder5))
            Me.TreeImages.Images.Add("install", Global.ELBEFEN.Dravimex.Hosting.Service.Properties.Resources.install_small)
        End Sub

        Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
            MyBase.OnLoad(e)
            ' UI state is skipped at design time; at run time it also runs when InstallDefinition
            ' was never set, leaving the buttons disabled or hidden.
            If Not Me.DesignMode Then Me.SetUIState()
        End Sub

        ''' <summary>
        ''' Hidden from the designer and from code serialization because the definition is a
        ''' run-time object that cannot be persisted in a form.
        ''' </summary>
        <Browsable(False), _
         System.ComponentModel.DesignerSerializationVisibility(Componentmodel.designerSerializationVisibility.Hidden)> _
        Public Property InstallDefinition() As InstallDefinition
            Get
                Return Me._installDefinition
            End Get
            Set(ByVal value As InstallDefinition)
                ' Assigning the same instance again does nothing, so the tree is not rebuilt and
                ' the selection is not lost.
                If (Not Object.ReferenceEquals(Me._installDefinition, value)) Then
                    ' LoadTree selects the root node, so the selection change is held and reported
                    ' once when this setter finishes.
                    Me.HoldSelectionChangeEvents()
                    Try
                        ' The old definition is unsubscribed before the swap; otherwise its resets
                        ' would sync the tree against the new definition.
                        If Not Me._installDefinition Is Nothing Then RemoveHandler Me._installDefinition.InstallContentReset, AddressOf Me._installDefinition_InstallContentReset
                        Me._installDefinition = value
                        ' reload tree
                        LoadTree()
                        ' Subscribing only after LoadTree means SyncTree can rely on a root node
                        ' existing whenever a reset arrives.
                        If Not Me._installDefinition Is Nothing Then AddHandler Me._installDefinition.InstallContentReset, AddressOf Me._installDefinition_InstallContentReset
                        ' set ui state
                        SetUIState()
                    Finally
                        ' The counter is released in Finally; if it were skipped after an
                        ' exception, SelectedFolderChanged would stay held for good.
                        Me.ResumeSelectionChangeEvents()
                    End Try
                End If
            End Set
        End Property
        Private _installDefinition As InstallDefinition

        ''' <summary>
        ''' Syncs the nodes first and only then re-raises the reset, so listeners see a tree and
        ''' selection that already match the new content.
        ''' </summary>
        Private Sub _installDefinition_InstallContentReset(ByVal sender As Object, ByVal e As System.EventArgs)
            SyncTree()
            OnInstallContentReset()
        End Sub

        Public Event InstallContentReset As EventHandler
        Protected Overridable Sub OnInstallContentReset()
            RaiseEvent InstallContentReset(Me, EventArgs.Empty)
        End Sub

        ''' <summary>
        ''' Loads the definitions folder tree structure into the tree view control.
        ''' </summary>
        Private Sub LoadTree()
            ' This nests inside any hold the caller already took; the counter reaches zero only at
            ' the outermost resume.
            Me.HoldSelectionChangeEvents()
            Try
                Me.Tree.BeginUpdate()
                Try
                    ' Old nodes are unhooked before they are cleared so they stop handling their
                    ' folders' InstallModeChanged events.
                    If Not Me.RootNode Is Nothing Then Me.RootNode.Unhook()
                    Me.Tree.Nodes.Clear()
                    If Not Me.InstallDefinition Is Nothing Then
                        Dim iFolderNode As New FolderNode(Me.InstallDefinition.InstallFolder)
                        ' The FolderNode constructor set the folder's own name and icon; the root
                        ' replaces both with a fixed caption and the install icon.
                        iFolderNode.Text = "(Deployment Folder)"
                        iFolderNode.ImageKey = "install"
                        iFolderNode.SelectedImageKey = iFolderNode.ImageKey
                        Me.Tree.Nodes.Add(iFolderNode)
                        LoadTree(iFolderNode)
                        iFolderNode.Expand()
                        ' Selecting the root updates the cached folder, but the change event waits
                        ' for the outermost ResumeSelectionChangeEvents.
                        Me.SelectedNode = iFolderNode
                    End If
                Finally
                    Me.Tree.EndUpdate()
                End Try
            Finally
                Me.ResumeSelectionChangeEvents()
            End Try
        End Sub

        ''' <summary>
        ''' Loads the folder structure underneath the given node into the tree control.
        ''' </summary>
        Private Sub LoadTree(ByVal node As FolderNode)
            ' Builds the tree depth-first, adding child nodes in the same order as the folder's
            ' Folders collection so node indexes match folder indexes.
            Dim iChildNode As FolderNode
            For Each vFolder As DefinitionFolder In node.Folder.Folders
                iChildNode = New FolderNode(vFolder)
                node.Nodes.Add(iChildNode)
                LoadTree(iChildNode)
            Next
        End Sub

        ''' <summary>
        ''' Gets the current root node.
        ''' </summary>
        Private ReadOnly Property RootNode() As FolderNode
            Get
                ' LoadTree adds a single top-level node, so the root is always at index 0; an
                ' empty tree gives Nothing.
                If Me.Tree.Nodes.Count > 0 Then
                    Return Me.Tree.Nodes(0)
                End If
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Syncs the folder tree with the installation folder contents, without
        ''' reloading the entire tree.
        ''' </summary>
        Private Sub SyncTree()
            ' Needs a loaded tree; the InstallDefinition setter attaches the reset handler only
            ' after LoadTree has built a root.
            Me.HoldSelectionChangeEvents()
            Try
                Me.Tree.BeginUpdate()
                Try
                    ' save current selection
                    Dim iCurrFolder As DefinitionFolder = Me.SelectedFolder, iRootFolder As DefinitionFolder = Me.InstallDefinition.InstallFolder
                    ' Folders are compared by reference throughout this control, not by name.
                    If Not Object.ReferenceEquals(iRootFolder, Me.RootNode.Folder) Then
                        ' fully reload if root folder has changed (should normally be equal, we are just very cautious here!)
                        Me.LoadTree()
                    Else
                        ' sync tree
                        Me.SyncTree(Me.RootNode)
                    End If
                    ' ensure root node is expanded
                    Me.RootNode.Expand()
                    ' try to restore selection
                    Dim iCurrNode As FolderNode = Me.FindNode(iCurrFolder)
                    ' If the saved folder no longer exists, the tree's own selection is kept and
                    ' ResumeSelectionChangeEvents reports whatever it now is.
                    If Not iCurrNode Is Nothing Then Me.SelectedNode = iCurrNode
                Finally
                    Me.Tree.EndUpdate()
                End Try
            Finally
                Me.ResumeSelectionChangeEvents()
            End Try
        End Sub

        ''' <summary>
        ''' Syncs the given nodes sub-folder structure with the underlying folder content.
        ''' </summary>
        Private Sub SyncTree(ByVal node As FolderNode)
            ' Works in three passes: it clears the marks, places a node for each folder in order,
            ' then removes the unmarked leftovers. Example: nodes [A,B,C] with folders now
            ' [B,D,A]. B is found at 1 and moved to 0, giving [B,A,C]. D is new and inserted at 1,
            ' giving [B,D,A,C]. A is already at 2. C is unmarked and removed, leaving [B,D,A].
            Dim iNode As FolderNode

            '# Mark nodes as not validated yet
            For Each iNode In node.Nodes
                ' Validated is a per-sync mark; it is cleared here so the marks left by an earlier
                ' sync do not count.
                iNode.Validated = False
            Next

            '# Loop through folders from start to end, adding new nodes or re-arranging
            '# existing nodes at the correct indexes
            Dim idx As Integer = 0
            For Each folder As DefinitionFolder In node.Folder.Folders
                ' try find a node for this folder
                iNode = Nothing
                For Each iChildNode As FolderNode In node.Nodes
                    ' Only unmarked nodes qualify, so one node is never matched twice; if the same
                    ' folder appears twice, each occurrence gets its own node.
                    If Not iChildNode.Validated AndAlso Object.ReferenceEquals(iChildNode.Folder, folder) Then
                        iNode = iChildNode
                        Exit For
                    End If
                Next

                ' if not found create it, otherwise force into correct location
                If iNode Is Nothing Then
                    iNode = New FolderNode(folder)
                    ' Every node before idx is already placed, so inserting at idx keeps them in
                    ' order.
                    node.Nodes.Insert(idx, iNode)
                ElseIf iNode.Index <> idx Then
                    ' A matched node is unmarked, so it sits at or after idx; moving it is a
                    ' Remove followed by an Insert at idx.
                    node.Nodes.Remove(iNode)
                    node.Nodes.Insert(idx, iNode)
                End If

                ' mark this node as validated
                iNode.Validated = True

                ' assure subnodes
                SyncTree(iNode)

                ' increase counter
                idx += 1
            Next

            '# Remove any nodes that have not been validated
            Dim i As Integer = 0
            ' A While loop is used because RemoveAt shifts later nodes down; i advances only when
            ' the node at i is kept.
            Do While i < node.Nodes.Count
                iNode = node.Nodes(i)
                If Not iNode.Validated Then
                    ' Unhook also detaches all descendants of the removed node, which are
                    ' discarded with it.
                    iNode.Unhook()
                    node.Nodes.RemoveAt(i)
                Else
                    i += 1
                End If
            Loop
        End Sub

        ''' <summary>
        ''' Sets the UI state.
        ''' </summary>
        Private Sub SetUIState()
            ' Without a definition, no folder operation is available.
            If InstallDefinition Is Nothing Then
                Me.NewFolderBtn.Enabled = False
                Me.InstallExcludeBtn.Enabled = False
                Me.DeleteFolderBtn.Visible = False
            Else
                ' set buttons
                Me.NewFolderBtn.Enabled = Not Me.SelectedFolder Is Nothing

                ' The exclude toggle is offered only for non-root folders, which have a Parent;
                ' its checked state mirrors the folder's install mode.
                Me.InstallExcludeBtn.Enabled = True
                If Not Me.SelectedFolder Is Nothing AndAlso Not Me.SelectedFolder.Parent Is Nothing Then
                    Me.InstallExcludeBtn.Checked = (Me.SelectedFolder.InstallMode = InstallIncludeModes.Exclude)
                Else
                    Me.InstallExcludeBtn.Enabled = False
                End If

                ' Only folders created through this control can be renamed in place or deleted;
                ' the toolstrip and label editing follow that flag together.
                If Not Me.SelectedFolder Is Nothing AndAlso Me.SelectedFolder.ManuallyCreated Then
                    Me.Tree.LabelEdit = True
                    Me.DeleteFolderBtn.Visible = True
                Else
                    Me.Tree.LabelEdit = False
                    Me.DeleteFolderBtn.Visible = False
                End If
            End If
        End Sub

        ''' <summary>
        ''' Gets or sets the currently selected node
        ''' </summary>
        Private Property SelectedNode() As FolderNode
            Get
                ' Every node this control adds is a FolderNode, so the tree's selected node is
                ' returned as one.
                If Not Me.Tree.SelectedNode Is Nothing Then
                    Return Me.Tree.SelectedNode
                Else
                    Return Nothing
                End If
            End Get
            Set(ByVal value As FolderNode)
                ' After setting the tree's selection, the cached folder is refreshed at once
                ' rather than waiting for AfterSelect.
                Me.Tree.SelectedNode = value
                Me.ResetSelectedFolder()
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the currently selected folder in the tree.
        ''' </summary>
        <Browsable(False), _
         System.ComponentModel.DesignerSerializationVisibility(Componentmodel.designerSerializationVisibility.Hidden)> _
        Public Property SelectedFolder() As DefinitionFolder
            Get
                Return Me._selectedFolder
            End Get
            Set(ByVal value As DefinitionFolder)
                ' Nothing clears the selection; any other folder must already have a node, or
                ' InvalidOperationException is thrown.
                If (value Is Nothing) Then
                    Me.SelectedNode = Nothing
                Else
                    Dim iNode As FolderNode = Me.FindNode(value)
                    If iNode Is Nothing Then
                        Throw New InvalidOperationException("Folder not found.")
                    Else
                        Me.SelectedNode = iNode
                    End If
                End If
            End Set
        End Property
        ''' <summary>
        ''' Cached selection, changed only through SetSelectedFolder so its event subscription moves
        ''' with it.
        ''' </summary>
        Private _selectedFolder As DefinitionFolder

        Public Event SelectedFolderChanged As EventHandler

        ''' <summary>
        ''' Set when the selected folder changed while events were held, so the change is still
        ''' reported after the cached value has caught up.
        ''' </summary>
        Private _selectionChanged As Boolean
        Private _holdSelectionChangeEvents As Integer
        Private Sub HoldSelectionChangeEvents()
            ' Only the outermost hold clears the pending flag; nested holds keep a change already
            ' recorded.
            If Me._holdSelectionChangeEvents = 0 Then Me._selectionChanged = False
            Me._holdSelectionChangeEvents += 1
        End Sub
        Private Sub ResumeSelectionChangeEvents()
            ' Example: the InstallDefinition setter holds (1) and LoadTree holds (2). The root is
            ' selected, so the flag is set. LoadTree resumes (1) and the setter resumes (0).
            ' ResetSelectedFolder then finds the cache current but the flag set, and raises the
            ' event once.
            Me._holdSelectionChangeEvents -= 1
            If Me._holdSelectionChangeEvents = 0 Then
                Me.ResetSelectedFolder()
            End If
        End Sub
        ''' <summary>
        ''' Compares the tree's selected folder with the cache. A difference updates the cache and
        ''' either raises the event or, while held, records it. With no difference, a recorded
        ''' change is raised once the hold count is zero.
        ''' </summary>
        Private Sub ResetSelectedFolder()
            Dim iSelectedFolder As DefinitionFolder = Nothing
            If Not Me.SelectedNode Is Nothing Then
                iSelectedFolder = Me.SelectedNode.Folder
            End If

            If Not Object.ReferenceEquals(iSelectedFolder, Me._selectedFolder) Then
                Me.SetSelectedFolder(iSelectedFolder)
                If Me._holdSelectionChangeEvents > 0 Then
                    Me._selectionChanged = True
                Else
                    Me.OnSelectedFolderChanged()
                End If
            ElseIf Me._holdSelectionChangeEvents = 0 Then
                If Me._selectionChanged Then
                    Me._selectionChanged = False
                    Me.OnSelectedFolderChanged()
                End If
            End If
        End Sub
        Private Sub SetSelectedFolder(ByVal value As DefinitionFolder)
            ' The InstallModeChanged subscription moves to the new folder so the exclude button
            ' stays correct when the mode changes elsewhere.
            If Not Object.ReferenceEquals(Me._selectedFolder, value) Then
                ' remove event handler
                If Not Me._selectedFolder Is Nothing Then RemoveHandler Me._selectedFolder.InstallModeChanged, AddressOf Me.SelectedFolderPropertyChanged
                ' set value
                Me._selectedFolder = value
                ' add event hanlder
                If Not Me._selectedFolder Is Nothing Then AddHandler Me._selectedFolder.InstallModeChanged, AddressOf Me.SelectedFolderPropertyChanged
            End If
        End Sub
        Private Sub SelectedFolderPropertyChanged(ByVal sender As Object, ByVal e As EventArgs)
            Me.SetUIState()
        End Sub
        ''' <summary>
        ''' Buttons are refreshed before listeners run, so handlers see the toolstrip state for the
        ''' new folder.
        ''' </summary>
        Protected Overridable Sub OnSelectedFolderChanged()
            Me.SetUIState()
            RaiseEvent SelectedFolderChanged(Me, EventArgs.Empty)
        End Sub

        ''' <summary>
        ''' Finds the node containing the given folder.
        ''' </summary>
        ''' <remarks>
        ''' This process can be quite slow on large trees, but is only used
        ''' when the entire tree is being synced, which already involves
        ''' parsing the entire tree.
        ''' </remarks>
        Private Function FindNode(ByVal folder As DefinitionFolder) As FolderNode
            ' Returns Nothing when the tree is empty; otherwise searches from the root.
            Return If(Me.RootNode Is Nothing, Nothing, Me.FindNode(Me.RootNode, folder))
        End Function

        ''' <summary>
        ''' Tries to find the node containing the given folder, that is a child
        ''' of the given node.
        ''' </summary>
        ''' <remarks>
        ''' This process can be quite slow on large trees, but is only used
        ''' when the entire tree is being synced, which already involves
        ''' parsing the entire tree.
        ''' </remarks>
        Private Function FindNode(ByVal node As FolderNode, ByVal folder As DefinitionFolder) As FolderNode
            ' see if this node contains the given folder
            If Object.ReferenceEquals(node.Folder, folder) Then Return node
            ' loop to child folders, go down the tree
            Dim iNode As FolderNode
            ' Depth-first, pre-order search by reference; the first matching node is returned, and
            ' Nothing if no node holds the folder.
            For Each iChildNode As FolderNode In node.Nodes
                iNode = Me.FindNode(iChildNode, folder)
                If Not iNode Is Nothing Then
                    Return iNode
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Tree node bound to one DefinitionFolder; its text, colour and icon follow the folder's
        ''' name and install mode.
        ''' </summary>
        Private Class FolderNode
            Inherits TreeNode
            ''' <summary>
            ''' The handler added here stays attached until Unhook is called.
            ''' </summary>
            Public Sub New(ByVal folder As DefinitionFolder)
                Me.Folder = folder
                Me.Text = folder.Name
                Me.SetUIState()
                AddHandler Me.Folder.InstallModeChanged, AddressOf Me.Folder_InstallModeChanged
            End Sub
            Private Sub Folder_InstallModeChanged(ByVal sender As Object, ByVal e As EventArgs)
                Me.SetUIState()
            End Sub

            ''' <summary>
            ''' Stops this node and its child nodes from following their folders' install mode.
            ''' </summary>
            Friend Sub Unhook()
                RemoveHandler Me.Folder.InstallModeChanged, AddressOf Me.Folder_InstallModeChanged
                For Each iChild As FolderNode In Me.Nodes
                    iChild.Unhook()
                Next
            End Sub

            ''' <summary>
            ''' Fixed for the node's lifetime; FindNode and SyncTree match nodes to folders by this
            ''' reference.
            ''' </summary>
            Public ReadOnly Folder As DefinitionFolder

            ''' <summary>
            ''' True while the label of a just-created folder is being edited, so an empty or
            ''' cancelled label deletes the new folder instead of keeping it.
            ''' </summary>
            Friend IsNewEdit As Boolean

            ''' <summary>
            ''' Called after a rename, because the node text is copied from the folder name and does
            ''' not follow it.
            ''' </summary>
            Friend Sub UpdateText()
                Me.Text = Me.Folder.Name
            End Sub

            ''' <summary>
            ''' Indicates if the node has been validated during a full tree sync.
            ''' </summary>
            Friend Validated As Boolean

            Private Sub SetUIState()
                ' Excluded folders are drawn grey with the disabled icon; all other modes use the
                ' normal look.
                If Me.Folder.InstallMode = InstallIncludeModes.Exclude Then
                    Me.ForeColor = Color.Gray
                    Me.ImageKey = "folder_dis"
                Else
                    Me.ForeColor = Color.Black
                    Me.ImageKey = "folder"
                End If
                ' The same icon is used when selected so selecting a node does not change its
                ' picture.
                Me.SelectedImageKey = Me.ImageKey
            End Sub
        End Class

        ''' <summary>
        ''' Event data naming the folder an event concerns.
        ''' </summary>
        Public Class DefinitionFolderEventArgs
            Public Sub New(ByVal folder As DefinitionFolder)
                Me.Folder = folder
            End Sub
            Public ReadOnly Folder As DefinitionFolder
        End Class

        Public Delegate Sub DefinitionFolderEventHandler(ByVal sender As Object, ByVal e As DefinitionFolderEventArgs)

        ''' <summary>
        ''' A listener sets Cancel to True to stop the folder from being deleted.
        ''' </summary>
        Public Class CancelDefinitionFolderEventArgs
            Inherits DefinitionFolderEventArgs
            Public Sub New(ByVal folder As DefinitionFolder)
                MyBase.New(folder)
            End Sub
            Public Cancel As Boolean
        End Class

        Public Delegate Sub CancelDefinitionFolderEventHandler(ByVal sender As Object, ByVal e As CancelDefinitionFolderEventArgs)

        Private Sub Tree_BeforeCollapse(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs)
            ' Keeps the deployment folder always expanded.
            If Object.ReferenceEquals(e.Node, Me.RootNode) Then e.Cancel = True
        End Sub

        Private Sub Tree_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs)
            Me.ResetSelectedFolder()
        End Sub

        Private Sub InstallExcludeBtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
            Try
                ' The root folder cannot be excluded, matching the button's enabled state in
                ' SetUIState.
                If Not Me.SelectedFolder Is Nothing AndAlso Not Me.SelectedFolder.Parent Is Nothing Then
                    UISettings.ToggleExclude(Me.SelectedFolder)
                End If
                ' update ui state
                Me.SetUIState()
            Catch ex As Exception
                Utils.ShowError(Me.FindForm(), ex)
            End Try
        End Sub

        ''' <summary>
        ''' Creates a uniquely named folder under the selection or, with none, under the install
        ''' root. It inserts its node at the folder's index and opens label editing; the rename is
        ''' finished in Tree_AfterLabelEdit.
        ''' </summary>
        Private Sub NewFolderBtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
            Try
                ' get selected folder
                Dim iCurrFolder As DefinitionFolder = Me.SelectedFolder
                ' default to root folder
                If iCurrFolder Is Nothing Then iCurrFolder = Me.InstallDefinition.InstallFolder
                ' get current node
                Dim iCurrNode As FolderNode = Me.FindNode(iCurrFolder)
                ' ensure current node is visible
                iCurrNode.EnsureVisible()
                ' create new folder
                Dim iNewFolder As DefinitionFolder = iCurrFolder.GetFolder(Me.GetNewFolderName(iCurrFolder), True)
                ' Marks the folder as manually created, which SetUIState uses to allow renaming
                ' and deleting it.
                iNewFolder.SetManuallyCreated()
                ' create new node
                Dim iNewNode As New FolderNode(iNewFolder)
                ' insert into tree
                iCurrNode.Nodes.Insert(iCurrFolder.Folders.IndexOf(iNewFolder), iNewNode)
                ' ensure new node is visible
                iNewNode.EnsureVisible()
                ' force label edit on tree
                Me.Tree.LabelEdit = True
                ' label edit new node
                iNewNode.IsNewEdit = True
                ' LabelEdit was forced on above because the current selection may not allow
                ' editing; the new node is not selected yet.
                iNewNode.BeginEdit()
            Catch ex As Exception
                Utils.ShowError(Me.FindForm(), ex)
            End Try
        End Sub
        ''' <summary>
        ''' Tries "(New Folder)", then "(New Folder 2)", "(New Folder 3)" and so on. The name must
        ''' be free among both subfolders and files. Example: with "(New Folder)" and "(New Folder
        ''' 2)" present, it returns "(New Folder 3)".
        ''' </summary>
        Private Function GetNewFolderName(ByVal parentFolder As DefinitionFolder) As String
            Dim iSuffix As Integer = 1
            Dim vName As String
            Do
                If iSuffix = 1 Then
                    vName = "(New Folder)"
                Else
                    vName = String.Format("(New Folder {0})", iSuffix)
                End If
                If Not parentFolder.Folders.Contains(vName) AndAlso _
                   Not parentFolder.Files.Contains(vName) Then
                    Return vName
                End If
                iSuffix += 1
            Loop
        End Function

        Private Sub Tree_AfterLabelEdit(ByVal sender As Object, ByVal e As System.Windows.Forms.NodeLabelEditEventArgs)
            Try
                Dim iFolderNode As FolderNode = e.Node
                Dim iFolder As DefinitionFolder = iFolderNode.Folder
                ' WinForms passes a Nothing label when the user cancels the edit, so cancelling
                ' and clearing the name are handled alike.
                If String.IsNullOrEmpty(e.Label) Then
                    ' cancel
                    e.CancelEdit = True
                    ' if new node, then remove it otherwise do nothing.
                    If iFolderNode.IsNewEdit Then
                        ' A cancelled new folder is removed from the tree and detached from its
                        ' parent folder by clearing Parent.
                        iFolderNode.Parent.Nodes.Remove(iFolderNode)
                        iFolder.Parent = Nothing
                    Else
                        ' For an existing folder the old name stays; reselecting keeps the cache
                        ' and buttons in step.
                        Me.SelectedFolder = iFolder
                        Exit Sub
                    End If
                Else
                    ' change name
                    iFolder.Rename(e.Label)
                    ' update node text
                    iFolderNode.UpdateText()
                    ' check index of item
                    Dim vNewIndex As Integer = iFolder.Parent.Folders.IndexOf(iFolder)
                    ' if the index is different then we have to re-order the nodes
                    If vNewIndex <> iFolderNode.Index Then
                        ' Renaming can change the folder's position in its parent's Folders
                        ' collection, so the node is moved to the same index to keep tree order
                        ' equal to folder order.
                        Dim vParentNode As FolderNode = iFolderNode.Parent
                        vParentNode.Nodes.Remove(iFolderNode)
                        vParentNode.Nodes.Insert(vNewIndex, iFolderNode)
                    End If
                    ' end edit
                    iFolderNode.IsNewEdit = False
                    ' Ends the edit while keeping the label; the node text has already been set
                    ' from the renamed folder.
                    iFolderNode.EndEdit(False)
                    ' reselect folder
                    Me.SelectedFolder = iFolder
                    ' reset buttons
                    Me.SetUIState()
                End If
            Catch ex As Exception
                ' cancel
                e.CancelEdit = True
                ' display error
                Utils.ShowError(Me.FindForm(), ex)
                ' restart edit
                e.Node.BeginEdit()
            End Try
        End Sub

        Private Sub DeleteFolderBtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
            Try
                ' CanDeleteInstallFolder shows its own message when a source blocks the delete and
                ' may be vetoed by listeners.
                If Not Me.SelectedFolder Is Nothing AndAlso Me.CanDeleteInstallFolder(Me.SelectedFolder) Then
                    If MessageBox.Show(Me, "Delete the selected folder?", "Delete?", MessageBoxButtons.OKCancel, _
                       MessageBoxIcon.Question) = Windows.Forms.DialogResult.OK Then
                        Dim iFolder As DefinitionFolder = Me.SelectedFolder
                        Dim selectedNode As FolderNode = Me.FindNode(iFolder)
                        ' The node is removed, then the folder is detached from the definition by
                        ' clearing its Parent.
                        selectedNode.Parent.Nodes.Remove(selectedNode)
                        iFolder.Parent = Nothing
                        ' Removing the node moves the tree's selection, so the cache is refreshed
                        ' and SelectedFolderChanged is raised.
                        Me.ResetSelectedFolder()
                    End If
                End If
            Catch ex As Exception
                Utils.ShowError(Me.FindForm(), ex)
            End Try
        End Sub

        Private Function CanDeleteInstallFolder(ByVal folder As DefinitionFolder) As Boolean
            ' check that none of the definitions sources install into this folder
            Dim vDestination As DefinitionFolder
            If Not Me.InstallDefinition Is Nothing Then
                ' A folder is blocked if any source's install destination lies within it, as
                ' DefinitionFolder.IsChildOf judges.
                For Each vSource As Source In Me.InstallDefinition.Sources
                    vDestination = vSource.GetInstallDestination(Me.InstallDefinition)
                    If Not vDestination Is Nothing AndAlso vDestination.IsChildOf(folder) Then
                        MessageBox.Show(Me, "The destination of at least one source is inside the selected folder.", _
                            "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Return False
                    End If
                Next
            End If
            ' check with listeners
            Dim args As New CancelDefinitionFolderEventArgs(folder)
            ' Listeners get the last say after the source check has passed.
            OnInstallFolderDeleting(args)
            Return Not args.Cancel
        End Function

        Public Event InstallFolderDeleting As CancelDefinitionFolderEventHandler
        Protected Overridable Sub OnInstallFolderDeleting(ByVal e As CancelDefinitionFolderEventArgs)
            RaiseEvent InstallFolderDeleting(Me, e)
        End Sub

        Protected Overrides ReadOnly Property DefaultMinimumSize() As System.Drawing.Size
            Get
                ' A 4x4 floor leaves room for the 1-pixel border and the 1-pixel insets that
                ' OnLayout reserves.
                Return New Size(4, 4)
            End Get
        End Property
        Public Overrides Property MinimumSize() As System.Drawing.Size
            Get
                Return MyBase.MinimumSize
            End Get
            Set(ByVal value As System.Drawing.Size)
                ' Each dimension is clamped separately; a requested 2x10 becomes 4x10.
                If value.Width < Me.DefaultMinimumSize.Width Then
                    value.Width = Me.DefaultMinimumSize.Width
                End If
                If value.Height < Me.DefaultMinimumSize.Height Then
                    value.Height = Me.DefaultMinimumSize.Height
                End If
                MyBase.MinimumSize = value
            End Set
        End Property

        Protected Overrides Sub OnLayout(ByVal e As System.Windows.Forms.LayoutEventArgs)
            MyBase.OnLayout(e)
            ' The toolstrip gets its preferred height and spans the width inside a 1-pixel inset;
            ' the tree fills the rest. Example: Height 200 and a toolstrip height of 25 give a
            ' toolstrip bottom of 26. The tree then starts at 27 with height 200 - 27 - 2 = 171.
            Dim iSize As Size = FolderToolstrip.GetPreferredSize(Size.Empty)
            FolderToolstrip.SetBounds(1, 1, Me.Width - 2, iSize.Height)

            Me.Tree.SetBounds(1, FolderToolstrip.Bottom + 1, Me.Width - 2, Me.Height - (FolderToolstrip.Bottom + 1) - 2)
        End Sub

        Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
            MyBase.OnPaint(e)
            Using iPen As New Pen(UISettings.BorderColor)
                ' Width - 1 and Height - 1 are used because DrawRectangle draws one pixel beyond
                ' the given size, so the outline lands on the outermost pixels.
                e.Graphics.DrawRectangle(iPen, 0, 0, Me.Width - 1, Me.Height - 1)
            End Using
        End Sub
    End Class


End Namespace
