using System;
using System.Linq;
using System.Windows.Forms;
using System.Drawing;

/// <summary>
/// Represents a context menu with the capability to search items for matches
/// to text typed into a local search window.
/// </summary>
internal class SearchContextMenuStrip : ContextMenuStrip
{
    /// <summary>
    /// Timer used to help dectect sudden focus shifts from "empty searches" to
    /// "a real search".
    /// </summary>
    private System.Windows.Forms.Timer _searchTimer;

    /// <summary>
    /// Boolean flag allowing or disallowing searching while control initializes.
    /// </summary>
    private bool _searchEnabled;

    /// <summary>
    /// Search search menu item where active search is choosen
    /// </summary>
    private SearchToolStripMenuItem _activeSearchItem;

    /// <summary>
    /// The SearchContextMenuStrip class constructor creates a new instance
    /// of this type of control.
    /// </summary>
    public SearchContextMenuStrip()
        : base()
    {
        // Instantiate the timer
        this._searchTimer = new System.Windows.Forms.Timer();

        // spec'ed interval
        this._searchTimer.Interval = 150;

        // Prep'ed for when a search item is activated
        this._searchTimer.Enabled = false;

        // Declare timer event handler
        this._searchTimer.Tick += new EventHandler(_searchTimer_Tick);
    }

    /// <summary>
    /// Method to obtain pref (combo size)
    /// </summary>
    /// <param name="proposedSize">
    /// sizing to align with
    /// </param>
    public override Size GetPreferredSize(Size proposedSize)
    {
        #region Dividing line

        // Local vars
        int maxTextWidth = 0;

        // Get item's growth for search items
        using (Graphics g = this.CreateGraphics())
        {
            // Locals
            Size txtSize;

            // Set max width
            foreach (ToolStripItem tsi in this.Items)
            {
                // Reset size
                txtSize = Size.Empty;

                // Obtain size
                if (tsi is SearchTargetMenuItem)
                {
                    // Check size
                    txtSize = ((SearchTargetMenuItem)tsi).GetPreferredSize(g);
                }
                // Or a search menu item type
                else if (tsi is SearchToolStripMenuItem)
                {
                    // Check size
                    txtSize = ((SearchToolStripMenuItem)tsi).GetPreferredSize(Size.Empty);
                }

                // Assign if greater than current max width
                if (maxTextWidth < txtSize.Width)
                    maxTextWidth = txtSize.Width;
            }
        }
        #endregion

        // Base's inner size
        Size itemSize = base.GetPreferredSize(proposedSize);

        // return widest
        return new Size(maxTextWidth + 30, itemSize.Height);
    }

    /// <summary>
    /// Removes all search target items from the strip.
    /// </summary>
    public void ClearSearchMenuItems()
    {
        // Suspend
        SuspendLayout();

        // Items are walked from the end so that RemoveAt does not shift the indexes still to be
        // visited.
        try
        {
            // Parse items
            for (int i = Items.Count - 1; i >= 0; i--)
            {
                // Check only targeted search items
                if (this.Items[i] is SearchTargetMenuItem)
                {
                    // Remove from collection
                    this.Items.RemoveAt(i);
                }
            }
        }
        finally
        {
            // Resume
            ResumeLayout();
        }
    }

    /// <summary>
    /// Inform whoever asks that we are focused
    /// </summary>
    public override bool Focused
    {
        // This always reports focus. It keeps the drop-down treated as active while the hosted
        // search box actually holds keyboard focus.
        get
        {
            // Indicate focused
            return true;
        }
    }

    /// <summary>
    /// Finds a search menu item among this owners collection of items.
    /// Returns null if no search menu item object found.
    /// </summary>
    protected SearchToolStripMenuItem FindSearchMenuItem()
    {
        // Interate through items
        foreach (ToolStripItem tsi in this.Items)
        {
            // Check type and exit if found
            if (tsi is SearchToolStripMenuItem)
                return tsi as SearchToolStripMenuItem;
        }

        // Return null
        return null;
    }

    /// <summary>
    /// Called when CM strip is raised
    /// 
    /// Strips will always be rendered completely on open.
    /// </summary>
    protected override void OnOpening(System.ComponentModel.CancelEventArgs e)
    {
        // Items hidden by the last search are shown again on each open, before the strip is
        // displayed.
        base.OnOpening(e);
        MakeAllVisible();
    }

    /// <summary>
    /// Makes all items visible.
    /// </summary>
    private void MakeAllVisible()
    {
        // SuspendLayout sits inside try, so ResumeLayout runs even if a visibility change throws.
        try
        {
            // Suspend layout
            SuspendLayout();
            foreach (ToolStripItem item in Items)
            {
                // Only for SearchTargetMenuItem objs
                if (item is SearchTargetMenuItem)
                    // Show item
                    item.Visible = true;
            }
        }
        finally
        {
            // Resume layout
            ResumeLayout();
        }
    }

    /// <summary>
    /// Only available search targets count. A hidden or separator item is never reported as
    /// selected.
    /// </summary>
    private SearchTargetMenuItem SelectedItem
    {
        get
        {
            // Check of the selected item
            foreach (ToolStripItem item in this.Items)
            {
                // Check only search target menu items
                if (item is SearchTargetMenuItem && item.Available && item.Selected)
                    return (SearchTargetMenuItem)item;
            }

            // Return null if nothing was Selected
            return null;
        }
    }

    /// <summary>
    /// Called when the strip is opened.
    /// </summary>
    protected override void OnOpened(EventArgs e)
    {
        // ActiveSearchItem is set before _searchEnabled. Clearing the text may raise
        // SearchTextChanged, and while searching is disabled that event does not start the timer.
        base.OnOpened(e);

        // Mark as having a current search item
        ActiveSearchItem = FindSearchMenuItem();

        // If non-null, clear its text and focus it
        if (ActiveSearchItem != null)
        {
            // Set text empty
            ActiveSearchItem.Text = string.Empty;

            // Set the focus
            ActiveSearchItem.Focus();
        }

        // Indicate searching and selection is enabled
        this._searchEnabled = true;
    }

    /// <summary>
    /// Handles the Closed event.
    /// </summary>
    protected override void OnClosed(ToolStripDropDownClosedEventArgs e)
    {
        base.OnClosed(e);
        
        // Disable searching and release the search item
        this._searchEnabled = false;
        // Setting this to null unhooks the events, so a closed strip no longer reacts to the
        // search item.
        ActiveSearchItem = null;
    }

    /// <summary>
    /// Marks the current search menu item representating this strip.  Will be
    /// null if no searcher instance is assigned.
    /// </summary>
    private SearchToolStripMenuItem ActiveSearchItem
    {
        get 
        {
            // Return current item
            return _activeSearchItem;
        }
        // The assignment is skipped when it is the same reference, so handlers are never hooked
        // twice to one item.
        set 
        {
            // Don't specify if current
            if (!object.ReferenceEquals(_activeSearchItem, value))
            {
                /* Unhook currently assigned search menu item events to this
                 * object instance */
                if (_activeSearchItem != null)
                {
                    // Unhook change notification
                    _activeSearchItem.SearchTextChanged -= new EventHandler(ActiveSearchItem_SearchTextChanged);
                    // Unhook key down notification
                    _activeSearchItem.KeyDown -= new KeyEventHandler(ActiveSearchItem_KeyDown); 
                }

                // Assign new item
                _activeSearchItem = value;

                // Assign new item's events to this object instance
                if (_activeSearchItem != null)
                {
                    // assign change notification
                    _activeSearchItem.SearchTextChanged += new EventHandler(ActiveSearchItem_SearchTextChanged);
                    // assign key down notification
                    _activeSearchItem.KeyDown += new KeyEventHandler(ActiveSearchItem_KeyDown);
                }
            }
        }
    }

    /// <summary>
    /// Allow arrow keys while focus in ActiveSearchItem
    /// </summary>
    private void ActiveSearchItem_KeyDown(object sender, KeyEventArgs e)
    {
        // Don't allow duplicate keydown
        if (!e.Handled)
        {
            // Just parse for up and down
            switch (e.KeyData)
            {
                // Up and down
                case Keys.Up:
                    // Select next
                    if (!SelectNext(false))
                        SelectLast();
                    // At the top, pressing Up wraps to the last available target. It also selects
                    // the last target when nothing is selected yet.
                    e.Handled = true;
                    break;
                case Keys.Down:
                    // Select next
                    if (!SelectNext(true))
                        SelectFirst();
                    // At the bottom, pressing Down wraps to the first available target. It also
                    // selects the first target when nothing is selected yet.
                    e.Handled = true;
                    break;
            }
        }
    }

    /// <summary>
    /// Selects the next target menu item after the current item.
    /// </summary>
    private bool SelectNext(bool forward)
    {
        // Check if an item is selected
        SearchTargetMenuItem selItem = SelectedItem;

        // If item is selected look for next and select it
        if (selItem != null)
        {
            /* Local vars - where 1 is forward and -1 is reverse - doesn't seem
             * to wrap from bottom to top or vice-versa. */
            int step = forward ? 1 : -1;
            // Items between targets, such as the search box or separators, are stepped over
            // because they are not SearchTargetMenuItem.
            int nextIndex = this.Items.IndexOf(selItem) + step;

            // Look at next to end or tip
            while (nextIndex >= 0 && nextIndex < this.Items.Count)
            {
                // Get item
                SearchTargetMenuItem searchTarget = (this.Items[nextIndex] as SearchTargetMenuItem);

                // Check valid and available
                if (searchTarget != null && searchTarget.Available)
                {
                    // Select it
                    searchTarget.Select();

                    // Exit with success
                    return true;
                }

                // Update step
                nextIndex += step;
            }
        }

        // Return indicating no selectable search target within range
        return false;
    }

    /// <summary>
    /// Lets the first search target item be selected.
    /// </summary>
    private bool SelectFirst()
    {
        // Interate searching for matches 
        foreach (ToolStripItem item in this.Items)
        {
            // If matches, Make it visible and selectable
            if (item is SearchTargetMenuItem && item.Available)
            {
                item.Select();

                // Return indicating something was found
                return true;
            }
        }

        // Return indicating nothing found
        return false;
    }

    /// <summary>
    /// Selects the last item that is an available search target menu
    /// item.  (Searching from bottom up.)
    /// </summary>
    /// <returns>
    /// true if something was selected, false if nothing was found.
    /// </returns>
    private bool SelectLast()
    {
        // Iterate from bottom to top
        for (int i = this.Items.Count - 1; i >= 0; i--)
        {
            // Check and select
            ToolStripItem item = this.Items[i];

            // Check for valid and selectable
            if (item is SearchTargetMenuItem && item.Available)
            {
                item.Select();
                return true;
            }
        }

        // Return indicating not found
        return false;
    }

    /// <summary>
    /// Handles the Tick event of the _searchTimer control.
    /// </summary>
    /// <param name="sender">
    /// Search timer
    /// </param>
    /// <param name="e">
    /// Event object - ignored
    /// </param>
    private void _searchTimer_Tick(object sender, EventArgs e)
    {
        // Stop the timer
        _searchTimer.Stop();

        // Let's do our thing - execute the search
        if (_searchEnabled == true)
        {
            // Execute search on enabled
            DoSearch();
        }
    }

    /// <summary>
    /// Respond to a search text changed event in the child menu item - presumably
    /// the SearchToolStripMenuItem object assigned by the owner object.
    /// </summary>
    private void ActiveSearchItem_SearchTextChanged(object sender, EventArgs e)
    {
        // Instead of executing search, just re-start the timer
        if (_searchEnabled == true)
        {
            // Stop timer
            this._searchTimer.Stop();

            // Restart timer
            this._searchTimer.Start();
        }
    }

    /// <summary>
    /// Execute search for matches.  
    /// </summary>
    private void DoSearch()
    {
        /* Assign current ThisAcquire*/
        SearchToolStripMenuItem thisAcquire = this.ActiveSearchItem;

        // Perform search only if not null
        if (thisAcquire != null)
        {
            // Suspend
            SuspendLayout();

            // The return inside try still reaches finally, so layout is always resumed.
            try
            {
                // If thisAcquire text is null are empty, reset form to initial state
                if (string.IsNullOrEmpty(thisAcquire.Text))
                {
                    // Turn everything on
                    MakeAllVisible();

                    // Exit
                    return;
                }

                // Local vars
                ToolStripItem firstAvailable = null;
                ToolStripItem firstFoundAvailable = null;
                // Despite its name, this flag stays true only while at most one non-default match
                // has been seen.
                bool firstFoundIsMutiple = true;
                bool defaultMatch = false;
                bool search_result;
                
                // Interate and compare
                foreach (ToolStripItem item in this.Items)
                {
                    // Check only target search items
                    if (item is SearchTargetMenuItem)
                    {
                        // Obtain search default match value
                        defaultMatch = false;

                        // Compare item display text to search text
                        search_result = IsSearchMatch((SearchTargetMenuItem)item, thisAcquire.Text,ref defaultMatch);

                        // Store results
                        item.Visible = search_result;

                        // Let one of the matching selectable items be selected
                        if (item.Visible)
                        {
                            // Items that set defaultMatch take priority for selection over
                            // ordinary matches.
                            if(defaultMatch)
                            {
                                // Take the first available item found in default match
                                if (firstAvailable == null)
                                    firstAvailable = item;
                            }
                            else
                            {
                                // Take the first item found not having default value
                                if (firstFoundAvailable == null)
                                {
                                    firstFoundAvailable = item;
                                }
                                else
                                {
                                    // Take note that more than one available item was found
                                    firstFoundIsMutiple = false;
                                }
                            }
                        }
                    }
                }

                // Select first found match
                if(firstAvailable != null)
                {
                    // A default match is selected even when other items match.
                    firstAvailable.Select();
                }
                else if(firstFoundIsMutiple && firstFoundAvailable != null)
                {
                    // An ordinary match is auto-selected only when it is the single one. For
                    // example, with two matches nothing is selected.
                    firstFoundAvailable.Select();
                }
            }
            finally
            {
                // Resume
                this.ResumeLayout();
            }
        }
    }

    /// <summary>
    /// Implements the required inheritor functionalty to do a match type test to each
    /// item in strip.
    /// </summary>
    /// <param name="item">
    /// Search strip item.
    /// </param>
    /// <param name="searchText">
    /// Text to search - and ignore the difference between upper and lower cases!
    /// </param>
    /// <param name="defaultMatch">
    /// Default comparison to return in place of some child comparison functions
    /// when match is not found
    /// </param>
    protected virtual bool IsSearchMatch(SearchTargetMenuItem item, string searchText, ref bool defaultMatch)
    {
        // Invoke the interrogated obj's public version
        return item.IsSearchMatch(searchText, ref defaultMatch);
    }

    /// <summary>
    /// Forward this to the base for now.
    /// </summary>
    protected override void OnItemClicked(ToolStripItemClickedEventArgs e)
    {
        // Forward call
        base.OnItemClicked(e);
    }
}
