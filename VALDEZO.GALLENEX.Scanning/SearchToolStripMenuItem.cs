using System;
using System.Windows.Forms;
using System.ComponentModel.Design;
using System.ComponentModel;
using System.Drawing;

/// <summary>
/// This class represents a ToolStripMenuItem that can host a SearchToolStripControl
/// </summary>
class SearchToolStripMenuItem : ToolStripControlHost
{
    #region EventHandling
    // Declare the SearchTextChanged event.
    public event EventHandler SearchTextChanged; 
    #endregion

    // Properties
    private Size _minimumSize = Size.Empty;

    /// <summary>
    /// Constructs a new SearchToolStripMenuItem
    /// </summary>
    public SearchToolStripMenuItem()
        : base(new SearchToolStripControl())
    {
        // Both handlers are attached once, to the control handed to the base constructor. Text
        // changes are re-raised as SearchTextChanged and key presses as this item's own KeyDown.
        Control.TextChanged += new EventHandler(Control_TextChanged);
        Control.KeyDown += new KeyEventHandler(Control_KeyDown);
    }

    /// <summary>
    /// Gets the underlying SearchToolStripControl based on the Control property of the ToolStripControlHost base class.
    /// </summary>
    private SearchToolStripControl Control
    {
        get
        {
            // The constructor always passes a SearchToolStripControl, so this cast does not yield
            // null for this item.
            return base.Control as SearchToolStripControl;
        }
    }

    /// <summary>
    /// Gets or sets the text for the SearchLabel
    /// </summary>
    [Browsable(true)]
    [Category("Appearance")]
    public string SearchLabel
    {
        get
        {
            return Control.SearchLabel;
        }
        set
        {
            Control.SearchLabel = value;
        }
    }
    /// <summary>
    /// Determines if the SearchLabel should be serialized.
    /// </summary>
    /// <returns></returns>
    private bool ShouldSerializeSearchLabel()
    {
        // This value must match the one in ResetSearchLabel. The designer writes SearchLabel only
        // when it differs from it.
        return SearchLabel != "Search items";
    }
    /// <summary>
    /// Resets the SearchLabel to its default value.
    /// </summary>
    private void ResetSearchLabel()
    {
        SearchLabel = "Search items";
    }
    /// <summary>
    /// Gets or sets the minimum size for the item.
    /// </summary>
    [Browsable(true)]
    [Category("Layout")]
    public Size MinimumSize
    {
        get
        {
            return _minimumSize;
        }
        set
        {
            _minimumSize = value;
        }
    }
    /// <summary>
    /// Determines if the MinimumSize should be serialized.
    /// </summary>
    /// <returns></returns>
    private bool ShouldSerializeMinimumSize()
    {
        // Size.Empty is the default, so the designer writes MinimumSize only once it is set to a
        // non-empty size.
        return MinimumSize != Size.Empty;
    }
    /// <summary>
    /// Resets the MinimumSize to its default value.
    /// </summary>
    private void ResetMinimumSize()
    {
        MinimumSize = Size.Empty;
    }

    /// <summary>
    /// This method is overridden to allow for setting the bounds of the control.  It
    /// ensures the x-coordinate is proper and the width is appropriate when the Owner
    /// is set.
    /// </summary>
    /// <param name="bounds">The bounds that are being set</param>
    protected override void SetBounds(Rectangle bounds)
    {
        // The incoming X and width are discarded. The item sits 1 pixel from the owner's left edge
        // and, when owned, is 2 pixels narrower than the owner, leaving 1 pixel on each side. For
        // example, an owner 200 wide gives X 1 and width 198. With no owner, the requested width
        // is kept.
        bounds.X = 1;
        if (Owner != null)
            bounds.Width = Owner.Width - 2;
        base.SetBounds(bounds);
    }

    /// <summary>
    /// Forwards the TextChanged event from a SearchToolStripControl
    /// </summary>
    /// <param name="sender">SearchToolStripControl that sent the notification</param>
    /// <param name="e">EventArgs provided by the SearchToolStripControl</param>
    private void Control_TextChanged(object sender, EventArgs e)
    {
        OnSearchTextChanged(e);
    }

    /// <summary>
    /// Forwards the KeyDown event from a SearchToolStripControl
    /// </summary>
    /// <param name="sender">SearchToolStripControl that sent the event notification.</param>
    /// <param name="e">EventArgs provided by the SearchToolStripControl.</param>
    private void Control_KeyDown(object sender, KeyEventArgs e)
    {
        OnKeyDown(e);
    }

    /// <summary>
    /// Gets or sets the text in the textbox portion of the SearchToolStripControl
    /// </summary>
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    [Browsable(false)]
    public string SearchText
    {
        get { return Control.Text; }
        set { Control.Text = value; }
    }

    /// <summary>
    /// This method is called when the SearchTextChanged event is raised.
    /// </summary>
    /// <param name="e"></param>
    protected virtual void OnSearchTextChanged(EventArgs e)
    {
        // If anyone's listening, raise the event.
        if (SearchTextChanged != null)
            SearchTextChanged(this, e);
    }

    /// <summary>
    /// Forwards focus request to the SearchToolStripControl is the Enter event 
    /// is encountered.
    /// </summary>
    /// <param name="e">EventArgs passed to the base.OnEnter method.</param>
    protected override void OnEnter(EventArgs e)
    {
        base.OnEnter(e);
        // Focus moves after base.OnEnter, so keyboard input entering the item goes to the hosted
        // text box.
        Control.Focus();
    }
}
