Imports System.Collections.ObjectModel
Imports System.ComponentModel

Namespace Install.Definition.UI
    ''' <summary>
    ''' Lists an install definition's sources, adds one of a registered source type through its
    ''' handler (or a CreatingSource listener), and removes the one selected.
    ''' </summary>
    Public Class SourceListControl
        Inherits UserControl

        ''' <summary>
        ''' Created afresh for each Add menu click, carrying the type the clicked handler was
        ''' registered with. AddSourceItem_Click reads Cancel first. It then reads Source, and calls
        ''' the handler's callback only when Source is still Nothing.
        ''' </summary>
        Public Class SourceEventArgs
            Inherits EventArgs

            Public Sub New(ByVal sourceType As Type)
                Me.SourceType = sourceType
            End Sub

            Public ReadOnly SourceType As Type
            ''' <summary>
            ''' A listener that creates the source itself sets it here; Cancel adds nothing.
            ''' </summary>
            Public Source As Source
            Public Cancel As Boolean
        End Class

        Public Delegate Sub SourceEventHandler(ByVal sender As Object, ByVal e As SourceEventArgs)

        ''' <summary>
        ''' Asks the user for a new source of sourceType; Nothing when cancelled.
        ''' </summary>
        Public Delegate Function AttachSourceHandler(ByVal owner As IWin32Window, ByVal sourceType As Type) As Source

        ''' <summary>
        ''' Raised before the registered callback runs, so a listener can supply the source itself
        ''' or veto the add.
        ''' </summary>
        Public Event CreatingSource As SourceEventHandler

        ''' <summary>
        ''' One instance per RegisterSourceHandler call. The same object is kept in _handlers and in
        ''' the Tag of its menu item, so a click leads straight back to its type, name and callback.
        ''' </summary>
        Private Class SourceHandler
            Public SourceType As Type
            Public Name As String
            Public Image As Image
            Public Callback As AttachSourceHandler
        End Class

        ''' <summary>
        ''' Kept in registration order; GetTypeName takes the first entry whose type matches.
        ''' </summary>
        Private ReadOnly _handlers As New List(Of SourceHandler)
        ''' <summary>
        ''' Nothing until Sources is set. While it is Nothing, both buttons stay disabled and both
        ''' click handlers return at once. Adds and removes go to this same collection object.
        ''' </summary>
        Private _sources As Collection(Of Source)

        Private ReadOnly _toolstrip As Global.ELBEFEN.Dravimex.Tools.UI.Controls.Toolstrip
        Private ReadOnly _addBtn As ToolStripDropDownButton
        Private ReadOnly _removeBtn As ToolStripButton
        Private ReadOnly _list As ListView

        ''' <summary>
        ''' The Fill list is added before the Top toolstrip, so the toolstrip docks first and the
        ''' list fills only the space below it. The closing SetUIState disables both buttons, since
        ''' no collection or handler exists yet.
        ''' </summary>
        Public Sub New()
            _toolstrip = New Global.ELBEFEN.Dravimex.Tools.UI.Controls.Toolstrip()
            _toolstrip.GripStyle = ToolStripGripStyle.Hidden
            _toolstrip.BottomBorder = True
            _addBtn = New ToolStripDropDownButton("Add Source", Global.ELBEFEN.Dravimex.Hosting.Service.Properties.Resources._new)
            _removeBtn = New ToolStripButton("Remove Source", Global.ELBEFEN.Dravimex.Hosting.Service.Properties.Resources.delete)
            AddHandler _removeBtn.Click, AddressOf RemoveBtn_Click
            _toolstrip.Items.AddRange(New ToolStripItem() {_addBtn, _removeBtn})

            _list = New ListView()
            _list.View = View.Details
            _list.FullRowSelect = True
            _list.HideSelection = False
            _list.MultiSelect = False
            _list.BorderStyle = BorderStyle.None
            _list.Dock = DockStyle.Fill
            _list.Columns.Add("Source", 420)
            _list.Columns.Add("Type", 150)
            ' Starts empty; RegisterSourceHandler adds images keyed by the source type's full
            ' name, which LoadItems uses as each item's ImageKey.
            _list.SmallImageList = New ImageList()
            AddHandler _list.SelectedIndexChanged, AddressOf List_SelectedIndexChanged

            _toolstrip.Dock = DockStyle.Top
            Me.Controls.Add(_list)
            Me.Controls.Add(_toolstrip)
            SetUIState()
        End Sub

        ''' <summary>
        ''' Setting replaces the collection and rebuilds the list. Changes made to the collection
        ''' from outside do not show until Sources is set again or a source is added or removed
        ''' here.
        ''' </summary>
        <Browsable(False)> _
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
        Public Property Sources() As Collection(Of Source)
            Get
                Return _sources
            End Get
            Set(ByVal value As Collection(Of Source))
                _sources = value
                LoadItems()
            End Set
        End Property

        ''' <summary>
        ''' Each call adds one drop-down item and re-evaluates the buttons. A Nothing callback
        ''' leaves adding to a CreatingSource listener.
        ''' </summary>
        Public Sub RegisterSourceHandler(ByVal sourceType As Type, ByVal name As String, ByVal displayImage As Image, ByVal attachSourceCallback As AttachSourceHandler)
            Dim handler As New SourceHandler With {.SourceType = sourceType, .Name = name, .Image = displayImage, .Callback = attachSourceCallback}
            _handlers.Add(handler)
            ' A type registered without an image gets no key, so its rows show no icon.
            If displayImage IsNot Nothing Then _list.SmallImageList.Images.Add(sourceType.FullName, displayImage)
            Dim item As New ToolStripMenuItem(name, displayImage)
            item.Tag = handler
            AddHandler item.Click, AddressOf AddSourceItem_Click
            _addBtn.DropDownItems.Add(item)
            SetUIState()
        End Sub

        Public Sub RegisterStandardFileSourceHandler()
            RegisterSourceHandler(GetType(FileSource), "File...", Global.ELBEFEN.Dravimex.Hosting.Service.Properties.Resources._new, AddressOf AttachFileSource)
        End Sub

        Public Sub RegisterStandardFolderSourceHandler()
            RegisterSourceHandler(GetType(FolderSource), "Folder...", Global.ELBEFEN.Dravimex.Hosting.Service.Properties.Resources.folder5, AddressOf AttachFolderSource)
        End Sub

        Public Sub RegisterStandardZipFileSourceHandler()
            RegisterSourceHandler(GetType(ZipFileSource), "Zip File...", Global.ELBEFEN.Dravimex.Hosting.Service.Properties.Resources.zip, AddressOf AttachZipFileSource)
        End Sub

        ''' <summary>
        ''' Returns Nothing when the dialog is cancelled, which AddSourceItem_Click treats as
        ''' nothing to add. Using disposes the dialog on either return path.
        ''' </summary>
        Private Shared Function AttachFileSource(ByVal owner As IWin32Window, ByVal sourceType As Type) As Source
            Using dialog As New OpenFileDialog()
                dialog.Title = "Add File Source"
                If dialog.ShowDialog(owner) = DialogResult.OK Then Return New FileSource(dialog.FileName)
            End Using
            Return Nothing
        End Function

        Private Shared Function AttachFolderSource(ByVal owner As IWin32Window, ByVal sourceType As Type) As Source
            Using dialog As New FolderBrowserDialog()
                dialog.Description = "Add Folder Source"
                If dialog.ShowDialog(owner) = DialogResult.OK Then Return New FolderSource(dialog.SelectedPath)
            End Using
            Return Nothing
        End Function

        Private Shared Function AttachZipFileSource(ByVal owner As IWin32Window, ByVal sourceType As Type) As Source
            Using dialog As New OpenFileDialog()
                dialog.Title = "Add Zip File Source"
                ' Two filter entries; the zip filter comes first and is the one selected when the
                ' dialog opens.
                dialog.Filter = "Zip files (*.zip)|*.zip|All files (*.*)|*.*"
                If dialog.ShowDialog(owner) = DialogResult.OK Then Return New ZipFileSource(dialog.FileName)
            End Using
            Return Nothing
        End Function

        ''' <summary>
        ''' Derived controls can override this to fill in or cancel the arguments before, or instead
        ''' of, raising the event.
        ''' </summary>
        Protected Overridable Sub OnCreatingSource(ByVal e As SourceEventArgs)
            RaiseEvent CreatingSource(Me, e)
        End Sub

        ''' <summary>
        ''' Order: listener, then callback, then duplicate check, then add, then list rebuild. Any
        ''' step can end the add quietly by returning.
        ''' </summary>
        Private Sub AddSourceItem_Click(ByVal sender As Object, ByVal e As EventArgs)
            Try
                If _sources Is Nothing Then Return
                Dim handler As SourceHandler = CType(CType(sender, ToolStripItem).Tag, SourceHandler)
                Dim args As New SourceEventArgs(handler.SourceType)
                OnCreatingSource(args)
                If args.Cancel Then Return
                Dim source As Source = args.Source
                ' The callback gets this control as the dialog owner.
                If source Is Nothing AndAlso handler.Callback IsNot Nothing Then source = handler.Callback(Me, handler.SourceType)
                If source Is Nothing Then Return
                ' A source equal to one already listed, as judged by Source.Equals, is dropped
                ' without notice.
                For Each existing As Source In _sources
                    If existing.Equals(source) Then Return
                Next
                ' The wait cursor is reset even if Add throws, because Dispose runs on the way
                ' out.
                Using New WaitCursorScope(Me)
                    _sources.Add(source)
                End Using
                ' The rebuild clears the selection, so Remove is disabled again afterwards.
                LoadItems()
            Catch ex As Exception
                Utils.ShowError(Me.FindForm(), ex)
            End Try
        End Sub

        Private Sub RemoveBtn_Click(ByVal sender As Object, ByVal e As EventArgs)
            Try
                ' MultiSelect is off, so at most one row is selected. Its Tag holds the Source
                ' placed there by LoadItems, and Remove takes out the first entry equal to it.
                If _sources Is Nothing OrElse _list.SelectedItems.Count = 0 Then Return
                Using New WaitCursorScope(Me)
                    _sources.Remove(CType(_list.SelectedItems(0).Tag, Source))
                End Using
                LoadItems()
            Catch ex As Exception
                Utils.ShowError(Me.FindForm(), ex)
            End Try
        End Sub

        Private Sub List_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
            SetUIState()
        End Sub

        ''' <summary>
        ''' Rebuilds every row from _sources, inside BeginUpdate/EndUpdate to avoid repainting per
        ''' row. Finally re-enables painting even if reading a source throws.
        ''' </summary>
        Private Sub LoadItems()
            _list.BeginUpdate()
            Try
                _list.Items.Clear()
                If _sources IsNot Nothing Then
                    For Each source As Source In _sources
                        Dim item As New ListViewItem(New String() {source.Description, GetTypeName(source.GetType())})
                        item.Tag = source
                        item.ImageKey = source.GetType().FullName
                        _list.Items.Add(item)
                    Next
                End If
            Finally
                _list.EndUpdate()
            End Try
            SetUIState()
        End Sub

        ''' <summary>
        ''' Example: a FolderSource registered as "Folder..." shows "Folder". A type without a
        ''' handler shows its class name. Matching uses Is, so a subclass of a registered type falls
        ''' back to its own class name.
        ''' </summary>
        Private Function GetTypeName(ByVal sourceType As Type) As String
            For Each handler As SourceHandler In _handlers
                If handler.SourceType Is sourceType Then Return handler.Name.TrimEnd("."c)
            Next
            Return sourceType.Name
        End Function

        ''' <summary>
        ''' Add needs a collection and at least one registered handler; Remove needs a collection
        ''' and a selected row.
        ''' </summary>
        Private Sub SetUIState()
            _addBtn.Enabled = _sources IsNot Nothing AndAlso _addBtn.DropDownItems.Count > 0
            _removeBtn.Enabled = _sources IsNot Nothing AndAlso _list.SelectedItems.Count > 0
        End Sub

        ''' <summary>
        ''' Dispose sets the default cursor rather than whatever cursor was showing before.
        ''' </summary>
        Private Class WaitCursorScope
            Implements IDisposable
            Private ReadOnly _control As Control
            Public Sub New(ByVal control As Control)
                _control = control
                _control.Cursor = Cursors.WaitCursor
            End Sub
            Public Sub Dispose() Implements IDisposable.Dispose
                _control.Cursor = Cursors.Default
            End Sub
        End Class

    End Class
End Namespace
