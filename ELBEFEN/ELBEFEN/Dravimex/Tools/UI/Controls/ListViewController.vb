' Binds a WinForms ListView in details mode to a keyed set of domain items, keeping a sorted and
' filtered copy of the rows in memory and pushing changes to the control. Callers supply items
' through RefreshData, UpdateItem or RemoveItem. Each item is matched by key in _keyItemIndex, its
' row text is built by the Column definitions, the nested Filter objects decide whether it is
' visible, and the sort comparer decides its slot in _inViewItems. The ListView's item order is
' kept equal to _inViewItems, so ListView indices are used directly as indices into that list. Row
' measurement and images are deferred until Load has run, and Option Compare Text makes the Like
' matching in TextSearchFilter case-insensitive.
Option Compare Text

Imports System.Drawing
Imports System.Windows.Forms
Imports ELBEFEN.Dravimex.Tools.UI.Controls.Actions

Namespace ELBEFEN.Dravimex.Tools.UI.Controls

    ''' <summary>
    ''' Subclasses define the columns through GetColumns and item identity through GetKey, and may
    ''' supply GetRefreshedState for full refreshes. Implementing IActionSubjectProvider exposes the
    ''' current selection to action menus.
    ''' </summary>
    Public MustInherit Class ListViewController(Of TItem, TKey) : Implements IActionSubjectProvider

        Public Event ItemDoubleClick As ItemMouseHandler
        Public Event ItemRightClick As ItemMouseHandler
        Public Event SelectionChanged As EventHandler

        Private _enhancedListView As IEnhancedListView
        ''' <summary>
        ''' Cached result of GetColumns, built on first access to Columns.
        ''' </summary>
        Private _columns() As Column
        ''' <summary>
        ''' Set once by Load; until then EnsureUpdated skips measuring and image assignment.
        ''' </summary>
        Private _loaded As Boolean
        Private _filters As FilterCollection

        ''' <summary>
        ''' The filter collection is created first so Filters is usable at once. The ListView must
        ''' be stored before InitializeComponent runs, because that method configures it and hooks
        ''' its events.
        ''' </summary>
        Public Sub New(listView As IEnhancedListView)
            _filters = New FilterCollection(Me)
            _enhancedListView = listView
            Me.List = _enhancedListView.ListView
            AddHandler List.Disposed, AddressOf List_Disposed
            InitializeComponent()
        End Sub

        ''' <summary>
        ''' Holds every known item, visible or hidden, keyed by GetKey. Hidden items stay here so a
        ''' later filter change can bring them back without reloading.
        ''' </summary>
        Private _keyItemIndex As Dictionary(Of TKey, EnhancedListViewItem) = New Dictionary(Of TKey, EnhancedListViewItem)
        ''' <summary>
        ''' Visible items in display order. Each entry's InViewIndex equals its position here, and
        ''' the ListView's Items are kept in the same order.
        ''' </summary>
        Private _inViewItems As List(Of EnhancedListViewItem) = New List(Of EnhancedListViewItem)
        ''' <summary>
        ''' When True, clicking a column header sorts by that column.
        ''' </summary>
        Private _autoSort As Boolean = True
        ''' <summary>
        ''' Nothing means unsorted, and new visible items are appended at the end.
        ''' </summary>
        Private _sortComparer As IComparer(Of TItem)

        Public ReadOnly Property EnhancedListView() As IEnhancedListView
            Get
                Return _enhancedListView
            End Get
        End Property

        ''' <summary>
        ''' The timer is stopped first so no refresh tick runs while the subclass hook runs and the
        ''' timer and image list are disposed.
        ''' </summary>
        Private Sub List_Disposed(sender As Object, e As EventArgs)
            AutoRefreshTimer.Stop()
            OnListDisposed()
            AutoRefreshTimer.Dispose()
            ImageList.Dispose()
        End Sub

        ''' <summary>
        ''' Hook for subclasses to release their own resources when the list goes away. It runs
        ''' after the timer has stopped and before the timer is disposed.
        ''' </summary>
        Protected Overridable Sub OnListDisposed()

        End Sub

        ''' <summary>
        ''' True both during and after disposal of the ListView, so work arriving late can avoid
        ''' touching the control.
        ''' </summary>
        Protected ReadOnly Property IsListDisposed() As Boolean
            Get
                Return List.IsDisposed OrElse List.Disposing
            End Get
        End Property


        ''' <summary>
        ''' Runs once, and later calls do nothing. Columns are added first so items already in the
        ''' list can be measured against them, and then each header is widened to fit its own
        ''' caption. One Graphics is shared by all measurements and disposed at the end.
        ''' </summary>
        Public Sub Load()
            If Not _loaded Then
                ' Set before measuring because EnsureUpdated only does its work once this flag is
                ' True.
                _loaded = True
                Using g As Graphics = Me.List.CreateGraphics()
                    List.BeginUpdate()
                    Try
                        For Each column As Column In Me.Columns
                            List.Columns.Add(column)
                        Next
                        For Each viewItem As EnhancedListViewItem In List.Items
                            EnsureUpdated(viewItem, g)
                        Next
                        For Each column As Column In Me.Columns
                            column.AutoSizeColumn(g, column.Text)
                        Next
                    Finally
                        List.EndUpdate()
                    End Try
                End Using
            End If
        End Sub

        Public ReadOnly Property Columns() As Column()
            Get
                ' GetColumns is called at most once. Items reuse these same Column instances for
                ' cell text and sizing.
                If _columns Is Nothing Then
                    _columns = GetColumns()
                End If
                Return _columns
            End Get
        End Property

        Protected MustOverride Function GetColumns() As Column()

        ''' <summary>
        ''' Forgets all items, including hidden ones, and empties the control. Columns, filters and
        ''' sorting are kept.
        ''' </summary>
        Public Sub Clear()
            _keyItemIndex.Clear()
            _inViewItems.Clear()
            Me.List.Items.Clear()
        End Sub

        ''' <summary>
        ''' The ListView must be hosted on a form, since the thread checks and marshalling below go
        ''' through it.
        ''' </summary>
        Protected ReadOnly Property Form() As Form
            Get
                Return List.FindForm
            End Get
        End Property

        Protected ReadOnly Property InvokeRequired() As Boolean
            Get
                Return Form.InvokeRequired
            End Get
        End Property

        Protected Function BeginInvoke(callback As [Delegate], ParamArray args() As Object) As IAsyncResult
            Return Form.BeginInvoke(callback, args)
        End Function

        Protected Function Invoke(callback As [Delegate], ParamArray args() As Object) As Object
            Return Form.Invoke(callback, args)
        End Function

        Private _imageListIndex As Dictionary(Of Image, Integer) = New Dictionary(Of Image, Integer)

        ''' <summary>
        ''' Returns the ImageList index for an image and adds the image only the first time it is
        ''' seen. The dictionary and the ImageList grow together, so the dictionary count before
        ''' adding is the new image's index. With two images registered, a third one gets index 2.
        ''' </summary>
        Public Function RegisterImage(image As Image) As Integer
            Dim index As Integer
            If Not _imageListIndex.TryGetValue(image, index) Then
                index = _imageListIndex.Count
                _imageListIndex.Add(image, index)
                ImageList.Images.Add(image)
            End If
            Return index
        End Function

        Public Sub RefreshData()
            RefreshData(False)
        End Sub

        ''' <summary>
        ''' Load runs first so columns exist before rows are filled. A synchronous refresh is used
        ''' when requested or when the subclass has no background support. Otherwise a new
        ''' background refresh starts only if none is already running.
        ''' </summary>
        Public Sub RefreshData(synchronousRefresh As Boolean)
            Load()
            If synchronousRefresh OrElse Not BackgroundRefreshSupported Then
                RefreshSynchronous()
            Else
                If Not IsProcessingBackgroundRefresh Then
                    OnRefreshDataBackground()
                End If
            End If
        End Sub

        ''' <summary>
        ''' Subclasses that return True must also override OnRefreshDataBackground, whose default
        ''' throws.
        ''' </summary>
        Protected Overridable ReadOnly Property BackgroundRefreshSupported() As Boolean
            Get
                Return False
            End Get
        End Property

        Protected Overridable ReadOnly Property IsProcessingBackgroundRefresh() As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Expected to start work that later feeds items through UpdateBackgroundRefreshItems.
        ''' </summary>
        Protected Overridable Sub OnRefreshDataBackground()
            Throw New NotImplementedException
        End Sub

        ''' <summary>
        ''' Sends the refreshed state to the UI in batches of 15, so the UI thread is only held for
        ''' one short batch at a time. For example, 40 items go as 15, 15 and 10. Any exception,
        ''' including a timeout, ends the refresh silently.
        ''' </summary>
        Private Function RefreshBackground(args() As Object) As Object
            Try
                Dim state As IList(Of TItem) = GetRefreshedState()
                Dim i As Integer = 0
                While i < state.Count
                    Const tranCount As Integer = 15
                    Dim c As Integer = tranCount
                    ' Shrinks the last batch to whatever is left.
                    If i + c > state.Count Then c = state.Count - i
                    UpdateBackgroundRefreshItems(state, i, c)
                    i += c
                End While
            Catch
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Reconciles every item from GetRefreshedState on the calling thread. Items missing from
        ''' the new state are left as they are, because removal only happens through RemoveItem.
        ''' </summary>
        Private Sub RefreshSynchronous()
            Dim state As IList(Of TItem) = GetRefreshedState()
            RefreshItemsDirect(state, 0, state.Count)
        End Sub

        ''' <summary>
        ''' On a worker thread it posts itself to the form's thread and blocks for up to 10 seconds
        ''' while the batch runs. A TimeoutException then propagates so the caller stops, and any
        ''' other error is swallowed. On the UI thread it applies the batch directly.
        ''' </summary>
        Protected Sub UpdateBackgroundRefreshItems(items As IList(Of TItem), index As Integer, count As Integer)
            Try
                If Form.InvokeRequired Then
                    ' BeginInvoke with a wait on its handle gives a bounded wait, whereas Invoke
                    ' would wait with no limit.
                    If Not Form.BeginInvoke(New RefreshItemsHandler(AddressOf UpdateBackgroundRefreshItems), items, index, count).AsyncWaitHandle.WaitOne(TimeSpan.FromSeconds(10)) Then
                        Throw New TimeoutException
                    End If
                Else
                    RefreshItemsDirect(items, index, count)
                End If
            Catch ex As TimeoutException
                Throw
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Has the same signature as UpdateBackgroundRefreshItems so that method can be posted to
        ''' the UI thread.
        ''' </summary>
        Protected Delegate Sub RefreshItemsHandler(items As IList(Of TItem), index As Integer, count As Integer)

        ''' <summary>
        ''' Updates the in-memory model for count items starting at index without touching the
        ''' ListView, then syncs the control once for the whole batch. The range is clipped to the
        ''' end of the list. If any selected visible item changed, one ActionSubjectsChanged
        ''' notification is raised after the sync rather than one per item.
        ''' </summary>
        Private Sub RefreshItemsDirect(items As IList(Of TItem), index As Integer, count As Integer)
            Dim viewBuilderState As Boolean = False

            Dim i As Integer = 0
            While i < count AndAlso (index + i) < items.Count
                Dim item As TItem = items(index + i)
                RefreshItem(item, False, False, viewBuilderState)
                i += 1
            End While

            SyncListViewItems()
            If viewBuilderState Then
                OnViewBuilderActionSubjectsChanged(EventArgs.Empty)
            End If
        End Sub

        ''' <summary>
        ''' Single-item form that raises the action-subject notification itself when a selected item
        ''' was affected.
        ''' </summary>
        Private Sub RefreshItem(item As TItem, isRemoved As Boolean, syncListView As Boolean)
            Dim viewBuilderState As Boolean = False
            RefreshItem(item, isRemoved, syncListView, viewBuilderState)
            If viewBuilderState Then
                OnViewBuilderActionSubjectsChanged(EventArgs.Empty)
            End If
        End Sub

        ''' <summary>
        ''' Core reconciliation for one item, found by key. A removal drops the item from the index
        ''' and from the view, and removing an unknown item is ignored. Otherwise the item is
        ''' updated or created, and then the filters decide whether it is added to, moved within or
        ''' removed from the view. updateViewBuilderState is only ever set to True here, so callers
        ''' can accumulate it across a batch.
        ''' </summary>
        Private Sub RefreshItem(item As TItem, isRemoved As Boolean, syncListView As Boolean, ByRef updateViewBuilderState As Boolean)
            Dim viewItem As EnhancedListViewItem = Nothing
            Dim key As TKey = GetKey(item)
            If _keyItemIndex.TryGetValue(key, viewItem) Then
                'Already have this item, update it or remove it
                If isRemoved Then
                    _keyItemIndex.Remove(key)
                    ' Only a visible item holds a slot in _inViewItems and in the ListView.
                    If viewItem.InView Then
                        ' Removing a selected row changes the action subjects.
                        If viewItem.Selected Then
                            updateViewBuilderState = True
                        End If
                        RemoveItemFromView(viewItem, syncListView)
                    End If
                    Return
                Else
                    ' Replaces the data and rebuilds the cell text, unless ItemsEqual reports no
                    ' change.
                    viewItem.UpdateItem(item)
                End If
            Else
                'Don't need to create an item if it is already removed
                If isRemoved Then
                    Return
                End If

                viewItem = CreateViewItem()
                ' SetState creates and fills the sub-items before the filters run, because
                ' TextSearchFilter matches against sub-item text.
                viewItem.SetState(Me, item)
                _keyItemIndex.Add(key, viewItem)
            End If
            'Either updating Or adding
            If ShouldItemBeInView(viewItem) Then
                ' An item that is already in view may need a new position if its sort value
                ' changed.
                If Not viewItem.InView Then
                    'Adding to view
                    AddItemToView(viewItem, syncListView)
                Else
                    'Update in view
                    UpdateItemInView(viewItem, syncListView)
                    ' Only a visible, selected item that changed affects the action subjects; a
                    ' row that has just been added cannot be selected yet.
                    If viewItem.Selected Then
                        updateViewBuilderState = True
                    End If
                End If
            Else
                ' An item rejected by a filter stays in _keyItemIndex and can reappear on a later
                ' filter change.
                If viewItem.InView Then
                    'Remove from view
                    RemoveItemFromView(viewItem, syncListView)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Batch update for subclasses. All items are applied and the ListView is synced once.
        ''' </summary>
        Protected Sub UpdateItems(items As IList(Of TItem))
            RefreshItemsDirect(items, 0, items.Count)
        End Sub

        Protected Sub UpdateItems(items As IList(Of TItem), index As Integer, count As Integer)
            RefreshItemsDirect(items, index, count)
        End Sub

        ''' <summary>
        ''' Single update that writes straight to the ListView.
        ''' </summary>
        Protected Sub UpdateItem(item As TItem)
            RefreshItem(item, False, True)
        End Sub

        ''' <summary>
        ''' Only the key of item is used to find the row, and an unknown item does nothing.
        ''' </summary>
        Protected Sub RemoveItem(item As TItem)
            RefreshItem(item, True, True)
        End Sub

        ''' <summary>
        ''' Returns the slot the item should take in _inViewItems under the current comparer, or -1
        ''' when unsorted. The slot is before the first item that compares greater, so equal items
        ''' keep their order. If the scan passes the item's own entry, the result is reduced by one
        ''' because that old slot will be vacated. In [A, B, C] with B now sorting after C, the scan
        ''' passes B and reaches the end, so it returns Count - 1 = 2.
        ''' </summary>
        Private Function GetSortedIndex(item As TItem) As Integer
            If _sortComparer Is Nothing Then
                Return -1
            End If

            Dim index As Integer = 0
            Dim passedItemAtKeyStart As Boolean = False
            For Each viewItem As EnhancedListViewItem In _inViewItems
                ' Reference identity, not comparison, finds the item's own current entry.
                If Object.ReferenceEquals(item, viewItem.Item) Then
                    passedItemAtKeyStart = True
                ElseIf _sortComparer.Compare(item, viewItem.Item) < 0 Then
                    If passedItemAtKeyStart Then 'compensate for the key
                        Return index - 1
                    Else
                        Return index
                    End If
                End If
                index += 1
            Next

            If passedItemAtKeyStart Then
                Return _inViewItems.Count - 1
            Else
                Return _inViewItems.Count
            End If
        End Function

        ''' <summary>
        ''' Inserts at the sorted slot, or appends when unsorted, then renumbers InViewIndex from
        ''' that slot to the end. The ListView changes only when syncListView is True. Otherwise a
        ''' later SyncListViewItems or ResetListViewItems brings it up to date.
        ''' </summary>
        Private Sub AddItemToView(item As EnhancedListViewItem, syncListView As Boolean)
            Dim sortedIndex As Integer = GetSortedIndex(item.Item)
            If sortedIndex = -1 Then
                sortedIndex = _inViewItems.Count
            End If

            _inViewItems.Insert(sortedIndex, item)
            For i As Integer = sortedIndex To _inViewItems.Count - 1
                _inViewItems(i).InViewIndex = i
            Next
            item.InView = True

            If syncListView Then
                InsertListViewItem(item)
            End If
        End Sub

        ''' <summary>
        ''' Uses the InViewIndex just assigned, so the row's position in the control matches
        ''' _inViewItems. A Graphics is created only if measuring is needed.
        ''' </summary>
        Private Sub InsertListViewItem(inViewItem As EnhancedListViewItem)
            List.BeginUpdate()
            Dim g As Graphics = Nothing
            Try
                List.Items.Insert(inViewItem.InViewIndex, inViewItem)
                EnsureUpdated(inViewItem, g)
            Finally
                If g IsNot Nothing Then g.Dispose()
                List.EndUpdate()
            End Try
        End Sub

        ''' <summary>
        ''' Moves the item to its new sorted slot by shifting the entries in between one place
        ''' toward the old slot. Moving from 1 to 3 copies entries 2 and 3 down to 1 and 2 and
        ''' renumbers them, then writes the item at 3.
        ''' </summary>
        Private Sub UpdateItemInView(item As EnhancedListViewItem, syncListView As Boolean)
            'Check if we need to reorder
            Dim origIndex As Integer = item.InViewIndex
            Dim sortedIndex As Integer = GetSortedIndex(item.Item)
            If sortedIndex <> -1 AndAlso sortedIndex <> origIndex Then
                If sortedIndex > origIndex Then
                    For i As Integer = origIndex To sortedIndex - 1
                        _inViewItems(i) = _inViewItems(i + 1)
                        _inViewItems(i).InViewIndex = i
                    Next
                Else
                    ' Moving toward the front shifts the entries between the new and old slots one
                    ' place back.
                    For i As Integer = origIndex To sortedIndex + 1 Step -1
                        _inViewItems(i) = _inViewItems(i - 1)
                        _inViewItems(i).InViewIndex = i
                    Next
                End If

                _inViewItems(sortedIndex) = item
                item.InViewIndex = sortedIndex
            End If

            If syncListView Then
                ' origIndex is passed because the item's InViewIndex has already changed while the
                ' control still holds the row at its old position.
                UpdateListViewItem(item, origIndex)
            End If
        End Sub

        ''' <summary>
        ''' Removes the row from its old position and inserts it at the new one only when the
        ''' position changed. It then re-measures the row and applies any pending image.
        ''' </summary>
        Private Sub UpdateListViewItem(inViewItem As EnhancedListViewItem, origIndex As Integer)
            List.BeginUpdate()
            Dim g As Graphics = Nothing
            Try
                If origIndex <> inViewItem.InViewIndex Then
                    List.Items.RemoveAt(origIndex)
                    List.Items.Insert(inViewItem.InViewIndex, inViewItem)
                End If
                EnsureUpdated(inViewItem, g)
            Finally
                If g IsNot Nothing Then g.Dispose()
                List.EndUpdate()
            End Try
        End Sub

        ''' <summary>
        ''' Removes the item at its stored InViewIndex and renumbers the entries after it. The
        ''' item's index is set to -1 so it reads as not in view.
        ''' </summary>
        Private Sub RemoveItemFromView(item As EnhancedListViewItem, syncListView As Boolean)
            Dim removedIndex As Integer = item.InViewIndex

            _inViewItems.RemoveAt(removedIndex)
            item.InView = False
            For i As Integer = removedIndex To _inViewItems.Count - 1
                _inViewItems(i).InViewIndex = i
            Next
            item.InViewIndex = -1

            If syncListView Then
                RemoveListViewItem(item, removedIndex)
            End If
        End Sub

        ''' <summary>
        ''' The index comes from the model before renumbering, which matches the row's position in
        ''' the control while the two are kept in step.
        ''' </summary>
        Private Sub RemoveListViewItem(item As EnhancedListViewItem, removedIndex As Integer)
            List.Items.RemoveAt(removedIndex)
        End Sub

        ''' <summary>
        ''' Makes the ListView's items match _inViewItems position by position with few moves. For
        ''' each slot it appends if the control is too short. If a different row is in the slot, it
        ''' pulls the wanted row from further down, when present, and inserts it there. Rows left
        ''' past the end of the model are trimmed afterwards. With control [A, C, B] and model [A,
        ''' B, C], slot 1 removes B from index 2 and inserts it at 1, which gives [A, B, C].
        ''' </summary>
        Private Sub SyncListViewItems()
            List.BeginUpdate()
            Dim g As Graphics = Nothing
            Try
                For i As Integer = 0 To _inViewItems.Count - 1
                    Dim viewItem As EnhancedListViewItem = _inViewItems(i)
                    If i >= List.Items.Count Then
                        'Handles Sorting case and adding a new item to the end
                        List.Items.Add(viewItem)
                    ElseIf viewItem IsNot List.Items(i) Then
                        ' The search starts after the slot because earlier slots already hold
                        ' their final rows.
                        For j As Integer = i + 1 To List.Items.Count - 1
                            If List.Items(j) Is viewItem Then
                                List.Items.RemoveAt(j)
                                Exit For
                            End If
                        Next
                        List.Items.Insert(i, viewItem)
                    End If
                    ' Each visible row is re-measured if its text changed and gets any pending
                    ' image.
                    EnsureUpdated(viewItem, g)
                Next
                ' After the loop, rows no longer in the model sit at the end and are trimmed here.
                While List.Items.Count > _inViewItems.Count
                    List.Items.RemoveAt(List.Items.Count - 1)
                End While
            Finally
                If g IsNot Nothing Then g.Dispose()
                List.EndUpdate()
            End Try
        End Sub

        ''' <summary>
        ''' Rebuilds the control from scratch in model order. It is used after a full sort or a
        ''' filter change, where most rows move.
        ''' </summary>
        Private Sub ResetListViewItems()
            List.BeginUpdate()
            Dim g As Graphics = Nothing
            Try
                List.Items.Clear()
                For Each viewItem As EnhancedListViewItem In _inViewItems
                    List.Items.Add(viewItem)
                    EnsureUpdated(viewItem, g)
                Next
            Finally
                If g IsNot Nothing Then g.Dispose()
                List.EndUpdate()
            End Try
        End Sub

        ''' <summary>
        ''' An item is visible only if every filter accepts it, so with no filters all items are
        ''' visible.
        ''' </summary>
        Private Function ShouldItemBeInView(item As EnhancedListViewItem) As Boolean
            For Each filter As Filter In Filters
                If Not filter.IsMatch(item) Then
                    Return False
                End If
            Next
            Return True
        End Function

        ''' <summary>
        ''' Measures the item's cells, widening columns as needed, and applies its image, but only
        ''' after Load. The Graphics is created on first need and handed back through g so a loop
        ''' shares one instance. The caller disposes it.
        ''' </summary>
        Private Sub EnsureUpdated(item As EnhancedListViewItem, ByRef g As Graphics)
            If _loaded Then 'If i haven't been loaded maybe I'm being populated before loading. Just assume that i get loaded so don't waste time...
                If item.RemeasureNeeded Then
                    If g Is Nothing Then g = List.CreateGraphics()
                    item.MeasureContents(g)
                End If
                item.EnsureImageSet()
            End If
        End Sub


        ''' <summary>
        ''' Must be overridden for RefreshData to work. It returns the full current set of items.
        ''' </summary>
        Protected Overridable Function GetRefreshedState() As IList(Of TItem)
            Throw New NotSupportedException()
        End Function

        ''' <summary>
        ''' Keys must be unique per item and stable across refreshes, because they index
        ''' _keyItemIndex.
        ''' </summary>
        Protected MustOverride Function GetKey(item As TItem) As TKey

        ''' <summary>
        ''' Override to supply a subclass of EnhancedListViewItem, for example one that sets Image
        ''' or SearchKeywords.
        ''' </summary>
        Protected Overridable Function CreateViewItem() As EnhancedListViewItem
            Return New EnhancedListViewItem(Me)
        End Function

        ''' <summary>
        ''' Returning True for unchanged data lets UpdateItem skip rebuilding cell text. The default
        ''' False always rebuilds.
        ''' </summary>
        Protected Overridable Function ItemsEqual(item1 As TItem, item2 As TItem) As Boolean
            Return False
        End Function

        Public ReadOnly Property Filters() As FilterCollection
            Get
                Return _filters
            End Get
        End Property

        ''' <summary>
        ''' Setting a comparer re-sorts the view at once. Setting Nothing keeps the current order
        ''' and makes later additions append.
        ''' </summary>
        Public Property SortComparer() As IComparer(Of TItem)
            Get
                Return _sortComparer
            End Get
            Set(value As IComparer(Of TItem))
                _sortComparer = value
                If _sortComparer IsNot Nothing Then
                    DoSort()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Stable insertion sort of the visible items into a new list. Each item goes before the
        ''' first already placed item that compares greater, so ties keep their previous order.
        ''' Indices are renumbered and the ListView is rebuilt. Hidden items are placed in order
        ''' when they come back into view.
        ''' </summary>
        Private Sub DoSort()
            Dim sortedItems As List(Of EnhancedListViewItem) = New List(Of EnhancedListViewItem)(_inViewItems.Capacity)
            For Each viewItem As EnhancedListViewItem In _inViewItems
                Dim inserted As Boolean = False
                For i As Integer = 0 To sortedItems.Count - 1
                    If _sortComparer.Compare(viewItem.Item, sortedItems(i).Item) < 0 Then
                        sortedItems.Insert(i, viewItem)
                        inserted = True
                        Exit For
                    End If
                Next
                If Not inserted Then
                    sortedItems.Add(viewItem)
                End If
            Next
            For i As Integer = 0 To sortedItems.Count - 1
                sortedItems(i).InViewIndex = i
            Next
            _inViewItems = sortedItems
            ResetListViewItems()
        End Sub

        Public Property AutoSort() As Boolean
            Get
                Return _autoSort
            End Get
            Set(value As Boolean)
                _autoSort = value
            End Set
        End Property

        ''' <summary>
        ''' Clicking the column that is already sorted flips its direction and re-sorts. Clicking
        ''' another column installs a new ascending ColumnSorter, and the SortComparer setter sorts.
        ''' Comparers of any other type are replaced.
        ''' </summary>
        Private Sub List_ColumnClick(sender As Object, e As ColumnClickEventArgs)
            If AutoSort Then
                ' The header can be cast because only Column instances are added to List.Columns,
                ' in Load.
                Dim column As Column = DirectCast(List.Columns(e.Column), Column)
                If SortComparer IsNot Nothing AndAlso TypeOf SortComparer Is ColumnSorter AndAlso DirectCast(SortComparer, ColumnSorter).Column Is column Then
                    'Toggle direction
                    DirectCast(SortComparer, ColumnSorter).Descending = Not DirectCast(SortComparer, ColumnSorter).Descending
                    DoSort()
                Else
                    SortComparer = New ColumnSorter(column)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Re-evaluates every known item, including hidden ones, updating only the model, and then
        ''' rebuilds the control once. FilterCollection calls it on every add, replace, remove,
        ''' clear or filter change.
        ''' </summary>
        Private Sub FiltersChanged()
            'Rebuild the whole view
            For Each viewItem As EnhancedListViewItem In _keyItemIndex.Values
                If ShouldItemBeInView(viewItem) Then
                    If Not viewItem.InView Then
                        AddItemToView(viewItem, False)
                    End If
                Else
                    If viewItem.InView Then
                        RemoveItemFromView(viewItem, False)
                    End If
                End If
            Next

            ResetListViewItems()
        End Sub

        ''' <summary>
        ''' Maps the ListView's selected indices through _inViewItems, which works because both
        ''' lists share the same order. Indices outside the model are skipped.
        ''' </summary>
        Public ReadOnly Property SelectedItems() As TItem()
            Get
                Dim items As List(Of TItem) = New List(Of TItem)(List.SelectedIndices.Count)
                Dim i As TItem
                For Each index As Integer In List.SelectedIndices
                    i = GetItemByIndex(index)
                    If i IsNot Nothing Then
                        items.Add(i)
                    End If
                Next
                Return items.ToArray()
            End Get
        End Property

        ''' <summary>
        ''' Uses the same mapping as SelectedItems and returns the GetKey of each item.
        ''' </summary>
        Public ReadOnly Property SelectedItemKeys() As TKey()
            Get
                Dim selectedKeys() As TKey
                Dim keys As List(Of TKey) = New List(Of TKey)(List.SelectedIndices.Count)
                Dim i As TItem
                For Each index As Integer In List.SelectedIndices
                    i = GetItemByIndex(index)
                    If i IsNot Nothing Then
                        keys.Add(GetKey(i))
                    End If
                Next
                selectedKeys = keys.ToArray()
                Return selectedKeys
            End Get
        End Property

        ''' <summary>
        ''' The getter returns the first selected item, or Nothing. The setter finds the row by key.
        ''' An unknown key leaves the selection unchanged, while a known but filtered-out item
        ''' clears the selection without selecting anything.
        ''' </summary>
        Public Property SelectedItem() As TItem
            Get
                If List.SelectedIndices.Count > 0 Then
                    Return GetItemByIndex(List.SelectedIndices(0))
                End If
                Return Nothing
            End Get
            Set(value As TItem)
                If value Is Nothing Then
                    List.SelectedIndices.Clear()
                Else
                    'Using this method as it will check that the item is actually in
                    'the list
                    Dim viewItem As EnhancedListViewItem = Nothing
                    If _keyItemIndex.TryGetValue(GetKey(value), viewItem) Then
                        List.SelectedIndices.Clear()
                        If viewItem.InViewIndex >= 0 Then
                            List.SelectedIndices.Add(viewItem.InViewIndex)
                        End If
                    End If
                End If
            End Set
        End Property

        ''' <summary>
        ''' Returns Nothing for an out-of-range index instead of throwing.
        ''' </summary>
        Private Function GetItemByIndex(index As Integer) As TItem
            If index >= 0 AndAlso index < _inViewItems.Count Then
                Return _inViewItems(index).Item
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Only visible rows are considered, so a checked item hidden by a filter is not returned.
        ''' </summary>
        Public ReadOnly Property CheckedItems() As TItem()
            Get
                Dim items As List(Of TItem) = New List(Of TItem)
                For Each viewItem As EnhancedListViewItem In _inViewItems
                    If viewItem.Checked Then
                        items.Add(viewItem.Item)
                    End If
                Next
                Return items.ToArray()
            End Get
        End Property

        ''' <summary>
        ''' Double-clicks on empty space are ignored. On a row, the provider's default action runs
        ''' on that item before the event is raised.
        ''' </summary>
        Private Sub List_MouseDoubleClick(sender As Object, e As MouseEventArgs)
            Dim hitTest As ListViewHitTestInfo = List.HitTest(e.X, e.Y)
            If hitTest.Item IsNot Nothing Then
                OnItemDoubleClick(New ItemMouseEventArgs(e, DirectCast(hitTest.Item, EnhancedListViewItem)))
            End If
        End Sub

        ''' <summary>
        ''' Only right clicks that land on a row are forwarded.
        ''' </summary>
        Private Sub List_MouseClick(sender As Object, e As MouseEventArgs)
            If e.Button = Windows.Forms.MouseButtons.Right Then
                Dim hitTest As ListViewHitTestInfo = List.HitTest(e.X, e.Y)
                If hitTest.Item IsNot Nothing Then
                    Dim viewItem As EnhancedListViewItem = DirectCast(hitTest.Item, EnhancedListViewItem)
                    OnItemRightClick(New ItemMouseEventArgs(e, viewItem))
                End If
            End If
        End Sub

        ''' <summary>
        ''' Exceptions from selection handlers are shown in a message box so they do not escape the
        ''' control's event.
        ''' </summary>
        Private Sub List_SelectedIndexChanged(sender As Object, e As EventArgs)
            Try
                OnSelectionChanged(e)
            Catch ex As Exception
                MessageBox.Show(List, ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Sub

        ''' <summary>
        ''' Uses the non-forced refresh, so a background refresh that is already running is not
        ''' restarted.
        ''' </summary>
        Private Sub AutoRefreshTimer_Tick(sender As Object, e As EventArgs)
            RefreshData()
        End Sub

        Protected Overridable Sub OnItemDoubleClick(e As ItemMouseEventArgs)
            ' The action receives only the clicked item, not the whole selection.
            If ActionViewProvider IsNot Nothing AndAlso ActionViewProvider.DefaultAction IsNot Nothing Then
                ActionViewProvider.DefaultAction.PerformAction(Me.EnhancedListView, e.ViewItem, New TItem() {e.Item})
            End If
            RaiseEvent ItemDoubleClick(Me, e)
        End Sub

        Protected Overridable Sub OnItemRightClick(e As ItemMouseEventArgs)
            ' Acts only when the builder hosts a context menu. A right click with nothing selected
            ' selects the clicked row first, so the menu has at least that item as its subject.
            ' With an existing selection, the whole selection is used.
            If MenuViewBuilder IsNot Nothing AndAlso TypeOf MenuViewBuilder.ViewHost Is ContextMenuStrip Then
                If Me.SelectedItems.Length = 0 Then
                    Me.SelectedItem = e.Item
                End If

                MenuViewBuilder.ActionSubjects = Me.SelectedItems
                DirectCast(MenuViewBuilder.ViewHost, ContextMenuStrip).Show(List, e.Location)
            End If
            RaiseEvent ItemRightClick(Me, e)
        End Sub

        ''' <summary>
        ''' Raises the public event and then tells action view builders that the subjects changed.
        ''' </summary>
        Protected Overridable Sub OnSelectionChanged(e As EventArgs)
            RaiseEvent SelectionChanged(Me, e)
            OnViewBuilderActionSubjectsChanged(e)
        End Sub

        ''' <summary>
        ''' Enabling starts timed calls to RefreshData at AutoRefreshInterval, which is in
        ''' milliseconds.
        ''' </summary>
        <System.ComponentModel.DefaultValue(False)> _
        <System.ComponentModel.Category("Behavior")> _
        Public Property AutoRefreshEnabled() As Boolean
            Get
                Return AutoRefreshTimer.Enabled
            End Get
            Set(value As Boolean)
                AutoRefreshTimer.Enabled = value
            End Set
        End Property

        <System.ComponentModel.Category("Behavior")> _
        <System.ComponentModel.DefaultValue(15000)> _
        Public Property AutoRefreshInterval() As Integer
            Get
                Return AutoRefreshTimer.Interval
            End Get
            Set(value As Integer)
                AutoRefreshTimer.Interval = value
            End Set
        End Property

        Private _actionViewProvider As ActionViewProvider
        ''' <summary>
        ''' Both setters push the provider into the menu builder, so the two can be assigned in
        ''' either order.
        ''' </summary>
        Public Property ActionViewProvider() As ActionViewProvider
            Get
                Return _actionViewProvider
            End Get
            Set(value As ActionViewProvider)
                _actionViewProvider = value

                If MenuViewBuilder IsNot Nothing Then
                    MenuViewBuilder.ActionViewProvider = ActionViewProvider
                End If
            End Set
        End Property

        Private _menuViewBuilder As IActionViewBuilder
        Public Property MenuViewBuilder() As IActionViewBuilder
            Get
                Return _menuViewBuilder
            End Get
            Set(value As IActionViewBuilder)
                _menuViewBuilder = value

                If MenuViewBuilder IsNot Nothing AndAlso ActionViewProvider IsNot Nothing Then
                    MenuViewBuilder.ActionViewProvider = ActionViewProvider
                End If
            End Set
        End Property

        ''' <summary>
        ''' Assigned once, in the constructor, from the wrapper's ListView.
        ''' </summary>
        Private ReadOnly List As ListView
        Private ImageList As ImageList
        Private AutoRefreshTimer As Timer

        Private Sub InitializeComponent()
            Me.ImageList = New ImageList()
            Me.AutoRefreshTimer = New Timer
            Me.List.FullRowSelect = True
            Me.List.SmallImageList = Me.ImageList
            Me.List.UseCompatibleStateImageBehavior = False
            Me.List.View = View.Details
            AddHandler List.MouseDoubleClick, AddressOf List_MouseDoubleClick
            AddHandler List.MouseClick, AddressOf List_MouseClick
            AddHandler List.SelectedIndexChanged, AddressOf List_SelectedIndexChanged
            AddHandler List.ColumnClick, AddressOf List_ColumnClick
            '
            'ImageList
            '
            Me.ImageList.ColorDepth = ColorDepth.Depth8Bit
            Me.ImageList.ImageSize = New System.Drawing.Size(16, 16)
            Me.ImageList.TransparentColor = System.Drawing.Color.Transparent
            '
            'AutoRefreshTimer
            '
            Me.AutoRefreshTimer.Interval = 15000
            AddHandler Me.AutoRefreshTimer.Tick, AddressOf AutoRefreshTimer_Tick
        End Sub

#Region "Public Structures"

        Public Class ItemEventArgs : Inherits EventArgs
            Public ReadOnly Item As TItem

            Public Sub New(item As TItem)
                Me.Item = item
            End Sub
        End Class
        Public Delegate Sub ItemHandler(sender As Object, e As ItemEventArgs)

        ''' <summary>
        ''' Carries the original mouse data plus the row that was hit and its item.
        ''' </summary>
        Public Class ItemMouseEventArgs : Inherits MouseEventArgs
            Public ReadOnly ViewItem As EnhancedListViewItem
            Public ReadOnly Item As TItem

            Public Sub New(args As MouseEventArgs, viewItem As EnhancedListViewItem)
                Me.New(args, viewItem, viewItem.Item)
            End Sub

            Public Sub New(args As MouseEventArgs, viewItem As EnhancedListViewItem, item As TItem)
                MyBase.New(args.Button, args.Clicks, args.X, args.Y, args.Delta)
                Me.ViewItem = viewItem
                Me.Item = item
            End Sub
        End Class
        Public Delegate Sub ItemMouseHandler(sender As Object, e As ItemMouseEventArgs)

#End Region

#Region "Nested Classes"

        ''' <summary>
        ''' A ListView row bound to one TItem. The controller owns InView and InViewIndex, which
        ''' record the row's slot in _inViewItems and are -1 while it is hidden.
        ''' </summary>
        Public Class EnhancedListViewItem : Inherits ListViewItem
            Public ReadOnly Owner As ListViewController(Of TItem, TKey)
            Private _item As TItem
            Private _image As Image
            Private _needsImageReset As Boolean

            Friend InView As Boolean
            Friend InViewIndex As Integer = -1

            Public Sub New(owner As ListViewController(Of TItem, TKey))
                Me.Owner = owner
            End Sub

            ''' <summary>
            ''' Adds one sub-item per column so UpdateStateFromItem can write by column position,
            ''' then fills in the text.
            ''' </summary>
            Friend Sub SetState(owner As ListViewController(Of TItem, TKey), item As TItem)
                For Each col As Column In Me.Owner.Columns
                    Me.SubItems.Add(New ListViewItem.ListViewSubItem)
                Next

                _item = item

                UpdateStateFromItem()
            End Sub

            Public ReadOnly Property Item() As TItem
                Get
                    Return _item
                End Get
            End Property

            ''' <summary>
            ''' Keeps the old item when ItemsEqual says nothing changed.
            ''' </summary>
            Friend Sub UpdateItem(item As TItem)
                If Not Me.Owner.ItemsEqual(Me.Item, item) Then
                    _item = item
                    UpdateStateFromItem()
                End If
            End Sub

            ''' <summary>
            ''' Changing the image only marks it. EnsureImageSet assigns the ImageList index later.
            ''' </summary>
            Public Property Image() As Image
                Get
                    Return _image
                End Get
                Set(value As Image)
                    If _image IsNot value Then
                        _image = value
                        _needsImageReset = True
                    End If
                End Set
            End Property

            ''' <summary>
            ''' Recomputes each column's text and flags a re-measure only when some text actually
            ''' differs. The subclass hook may set hasChanges to force a re-measure.
            ''' </summary>
            Private Sub UpdateStateFromItem()
                Dim hasChanges As Boolean = False
                Dim i As Integer = 0
                Dim sText As String
                For Each col As Column In Me.Owner.Columns
                    sText = col.GetCellText(Me.Item)
                    If Not String.Equals(Me.SubItems(i).Text, sText) Then
                        Me.SubItems(i).Text = sText
                        hasChanges = True
                    End If
                    i += 1
                Next

                OnUpdateStateFromItem(hasChanges)

                If hasChanges Then
                    _remeasureNeeded = True
                End If
            End Sub

            Protected Overridable Sub OnUpdateStateFromItem(ByRef hasChanges As Boolean)

            End Sub

            ''' <summary>
            ''' Starts True so a new item is measured the first time it is shown.
            ''' </summary>
            Private _remeasureNeeded As Boolean = True
            Friend ReadOnly Property RemeasureNeeded() As Boolean
                Get
                    Return _remeasureNeeded
                End Get
            End Property

            ''' <summary>
            ''' Clears the flag before measuring, so each change is measured once.
            ''' </summary>
            Friend Sub MeasureContents(g As Graphics)
                If RemeasureNeeded Then
                    _remeasureNeeded = False
                    OnMeasureContents(g)
                End If
            End Sub

            ''' <summary>
            ''' Widens each column as needed for this row's text.
            ''' </summary>
            Protected Overridable Sub OnMeasureContents(g As Graphics)
                Dim i As Integer = 0
                For Each col As Column In Me.Owner.Columns
                    col.AutoSizeColumn(g, Me.SubItems(i).Text)
                    i += 1
                Next
            End Sub

            ''' <summary>
            ''' Applies a pending image change. Nothing clears the icon; otherwise the image is
            ''' registered with the owner's ImageList.
            ''' </summary>
            Friend Sub EnsureImageSet()
                If _needsImageReset Then
                    If _image Is Nothing Then
                        Me.ImageIndex = -1
                    Else
                        Me.ImageIndex = Owner.RegisterImage(_image)
                    End If

                    _needsImageReset = False
                End If
            End Sub

            ''' <summary>
            ''' Extra text that TextSearchFilter matches besides the visible cells. Nothing means
            ''' there is none.
            ''' </summary>
            Protected Friend Overridable ReadOnly Property SearchKeywords() As String()
                Get
                    Return Nothing
                End Get
            End Property

        End Class

        ''' <summary>
        ''' A header that also extracts, formats, compares and sizes one value of an item.
        ''' </summary>
        Public MustInherit Class Column : Inherits ColumnHeader
            Public MustOverride Function GetCellValue(item As TItem) As Object

            Public Sub New(text As String)
                Me.New(text, String.Empty)
            End Sub

            Private _cachedIndex As Integer = -1
            Public Sub New(text As String, displayFormat As String)
                Me.Text = text
                _displayFormat = displayFormat
            End Sub

            Private _displayFormat As String
            Public Property DisplayFormat() As String
                Get
                    Return _displayFormat
                End Get
                Set(value As String)
                    _displayFormat = value
                End Set
            End Property

            ''' <summary>
            ''' Null and DBNull show as empty text. A DisplayFormat is used as a composite format,
            ''' so "N2" with 3.14159 gives "3.14". Without a format, Booleans show as Yes or No and
            ''' other values use ToString.
            ''' </summary>
            Public Overridable Function GetCellText(item As TItem) As String
                Dim o As Object = GetCellValue(item)
                If IsNull(o) Then
                    Return String.Empty
                ElseIf Not String.IsNullOrEmpty(DisplayFormat) Then
                    Return String.Format("{0:" & DisplayFormat & "}", o)
                ElseIf TypeOf o Is Boolean Then
                    If CBool(o) Then
                        Return "Yes"
                    Else
                        Return "No"
                    End If
                Else
                    Return o.ToString()
                End If
            End Function

            ''' <summary>
            ''' Orders null values against non-null ones according to SortNullValuestBeforeNonNull
            ''' and otherwise defers to Compare. With the default True, an ascending sort puts nulls
            ''' first. A descending ColumnSorter negates this result, so nulls go last.
            ''' </summary>
            Friend Function InternalCompare(x As TItem, y As TItem) As Integer
                Dim xColValue As Object = Me.GetCellValue(x)
                Dim yColValue As Object = Me.GetCellValue(y)
                If IsNull(xColValue) AndAlso IsNull(yColValue) Then
                    Return 0
                ElseIf IsNull(xColValue) Then
                    If Not SortNullValuestBeforeNonNull Then
                        Return 1
                    Else
                        Return -1
                    End If
                ElseIf IsNull(yColValue) Then
                    If Not SortNullValuestBeforeNonNull Then
                        Return -1
                    Else
                        Return 1
                    End If
                Else
                    Return Compare(xColValue, yColValue)
                End If
            End Function

            Protected Overridable Function Compare(xColValue As Object, yColValue As Object) As Integer
                ' If either side is a string, both are compared as text. Otherwise
                ' Comparer.Default is used, which needs the values to implement IComparable.
                If TypeOf xColValue Is String OrElse TypeOf yColValue Is String Then
                    Return String.Compare(xColValue.ToString(), yColValue.ToString())
                Else
                    Return System.Collections.Comparer.Default.Compare(xColValue, yColValue)
                End If
            End Function

            ''' <summary>
            ''' Treats database nulls the same as Nothing.
            ''' </summary>
            Private Function IsNull(value As Object) As Boolean
                Return Object.ReferenceEquals(value, Nothing) OrElse Object.ReferenceEquals(value, System.DBNull.Value)
            End Function

            Protected Overridable ReadOnly Property SortNullValuestBeforeNonNull() As Boolean
                Get
                    Return True
                End Get
            End Property

            ''' <summary>
            ''' Only ever widens the column, to the measured text width plus 18 pixels, or plus 36
            ''' for the first column. Empty text never changes the width.
            ''' </summary>
            Friend Sub AutoSizeColumn(g As Graphics, cellText As String)
                If Not String.IsNullOrEmpty(cellText) Then
                    Dim sz As Size = TextRenderer.MeasureText(g, cellText, ListView.Font)
                    Dim padding As Integer = 18
                    If CachedIndex = 0 Then
                        padding += 18
                    End If
                    If Me.Width < sz.Width + padding Then Me.Width = sz.Width + padding
                End If
            End Sub

            ''' <summary>
            ''' Index is -1 until the header is in a ListView, so the value is cached only once it
            ''' is non-negative.
            ''' </summary>
            Friend ReadOnly Property CachedIndex() As Integer
                Get
                    If _cachedIndex < 0 Then
                        _cachedIndex = Me.Index
                    End If
                    Return _cachedIndex
                End Get
            End Property

        End Class

        ''' <summary>
        ''' Compares items by one column's value and negates the result when Descending is set.
        ''' </summary>
        Protected Class ColumnSorter : Implements System.Collections.Generic.IComparer(Of TItem)

            Public ReadOnly Column As Column
            Public Descending As Boolean

            Public Sub New(column As Column)
                Me.Column = column
            End Sub

            Public Function Compare(x As TItem, y As TItem) As Integer Implements System.Collections.Generic.IComparer(Of TItem).Compare
                Dim r As Integer = Column.InternalCompare(x, y)
                If Descending Then
                    Return -r
                Else
                    Return r
                End If
            End Function

        End Class

#End Region

#Region "Filters"

        ''' <summary>
        ''' Subclasses call OnFilterChanged whenever their criteria change, so the owning controller
        ''' re-evaluates every item.
        ''' </summary>
        Public MustInherit Class Filter

            Public MustOverride Function IsMatch(item As EnhancedListViewItem) As Boolean

            Public Event FilterChanged As EventHandler
            Protected Overridable Sub OnFilterChanged(e As EventArgs)
                RaiseEvent FilterChanged(Me, e)
            End Sub

        End Class

        ''' <summary>
        ''' Matches a row when any cell text or search keyword fits a Like pattern built from
        ''' TextSearch.
        ''' </summary>
        Public Class TextSearchFilter : Inherits Filter
            Private _actualLikeFilter As String
            Private _searchText As String = String.Empty
            Public Property TextSearch() As String
                Get
                    Return _searchText
                End Get
                Set(value As String)
                    ' Null and empty are treated alike, and an unchanged value raises no event,
                    ' which avoids a needless rebuild.
                    If Not String.Equals(GetSearchTextValue(value), Me.TextSearch) Then
                        _searchText = GetSearchTextValue(value)
                        If String.IsNullOrEmpty(Me.TextSearch) Then
                            _actualLikeFilter = Nothing
                        Else
                            ' Text without an asterisk becomes a contains match, so "abc" turns
                            ' into "*abc*". Text with an asterisk is used as given, so "ab*" only
                            ' matches values that start with ab.
                            If Me.TextSearch.IndexOf("*"c) = -1 Then
                                _actualLikeFilter = "*" & Me.TextSearch & "*"
                            Else
                                _actualLikeFilter = Me.TextSearch
                            End If
                        End If
                        OnFilterChanged(EventArgs.Empty)
                    End If
                End Set
            End Property

            Private Function GetSearchTextValue(value As String) As String
                If String.IsNullOrEmpty(value) Then
                    Return String.Empty
                Else
                    Return value
                End If
            End Function

            Public Overrides Function IsMatch(item As EnhancedListViewItem) As Boolean
                ' Empty search text accepts every row.
                If String.IsNullOrEmpty(_actualLikeFilter) Then
                    Return True
                Else
                    For Each sub1 As System.Windows.Forms.ListViewItem.ListViewSubItem In item.SubItems
                        ' Like follows Option Compare Text, so matching ignores case.
                        If sub1.Text Like _actualLikeFilter Then
                            Return True
                        End If
                    Next

                    Dim keywords() As String = item.SearchKeywords
                    If keywords IsNot Nothing AndAlso keywords.Length > 0 Then
                        For Each keyword As String In keywords
                            If Not String.IsNullOrEmpty(keyword) Then
                                If keyword Like _actualLikeFilter Then
                                    Return True
                                End If
                            End If
                        Next
                    End If

                    Return False
                End If
            End Function

        End Class

        ''' <summary>
        ''' Keeps the owner's view in step with its filters. Each insert, replace, remove or clear,
        ''' and each FilterChanged from a contained filter, triggers one full re-evaluation.
        ''' </summary>
        Public Class FilterCollection : Inherits System.Collections.ObjectModel.Collection(Of Filter)
            Private _owner As ListViewController(Of TItem, TKey)
            ''' <summary>
            ''' Friend so that only the controller creates it, bound to that controller.
            ''' </summary>
            Friend Sub New(owner As ListViewController(Of TItem, TKey))
                MyBase.New(New List(Of Filter))
                _owner = owner
            End Sub

            'Level of events
            '1. Add a filter
            '2. When filter is added hook change event
            '3. Raise 1 event for filters changed
            '4. Remove the filter
            '5. Unhook change events
            '6. Raise 1 event for filter changed

            Protected Overrides Sub InsertItem(index As Integer, item As Filter)
                MyBase.InsertItem(index, item)
                HookFilterEvents(item)
                OnFiltersChanged()
            End Sub

            Protected Overrides Sub SetItem(index As Integer, item As Filter)
                Dim oldFilter As Filter = Me.Item(index)
                MyBase.SetItem(index, item)
                ' The old filter is unhooked so it no longer triggers rebuilds once it has left
                ' the collection.
                UnhookFilterEvents(oldFilter)
                HookFilterEvents(item)
                OnFiltersChanged()
            End Sub

            Protected Overrides Sub RemoveItem(index As Integer)
                Dim oldFilter As Filter = Me.Item(index)
                MyBase.RemoveItem(index)
                UnhookFilterEvents(oldFilter)
                OnFiltersChanged()
            End Sub

            Protected Overrides Sub ClearItems()
                ' Handlers are removed while the filters are still in the collection.
                For Each filter As Filter In Me
                    UnhookFilterEvents(filter)
                Next
                MyBase.ClearItems()
                OnFiltersChanged()
            End Sub

            Private Sub HookFilterEvents(filter As Filter)
                AddHandler filter.FilterChanged, AddressOf filter_FilterChanged
            End Sub

            Private Sub UnhookFilterEvents(filter As Filter)
                RemoveHandler filter.FilterChanged, AddressOf filter_FilterChanged
            End Sub

            Private Sub filter_FilterChanged(sender As Object, e As EventArgs)
                OnFiltersChanged()
            End Sub

            Private Sub OnFiltersChanged()
                _owner.FiltersChanged()
            End Sub

        End Class

#End Region

#Region "IActionSubjectProvider Members"

        ''' <summary>
        ''' Action providers see the current selection as their subjects.
        ''' </summary>
        Private ReadOnly Property ActionSubjects() As System.Collections.ICollection Implements IActionSubjectProvider.ActionSubjects
            Get
                Return SelectedItems
            End Get
        End Property

        ''' <summary>
        ''' Raised when the selection changes and when a refresh updates or removes a selected
        ''' visible row.
        ''' </summary>
        Friend Event ViewBuilderActionSubjectsChanged As EventHandler Implements IActionSubjectProvider.ActionSubjectsChanged
        Protected Overridable Sub OnViewBuilderActionSubjectsChanged(e As EventArgs)
            RaiseEvent ViewBuilderActionSubjectsChanged(Me, e)
        End Sub

#End Region


    End Class

End Namespace
