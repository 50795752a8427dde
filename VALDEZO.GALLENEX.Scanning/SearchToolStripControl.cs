using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;
using System.Drawing.Drawing2D;

/// <summary>
/// Provides a user control instance that draws itself in the Visual Studio 2005
/// style of Toolstrip search control.
/// </summary>
internal class SearchToolStripControl : UserControl
{
    /// <summary>
    /// Implements a specialized textbox that is able to return key events.
    /// </summary>
    private class SearchTextBox : TextBox
    {
        public SearchToolStripControl Owner;

        /// <summary>
        /// Refuse a key down?
        /// </summary>
        protected override bool IsInputKey(Keys keyData)
        {
            // Look for and suspend only the target keys
            switch (keyData)
            {
                // Returning true for these keys keeps the TextBox from treating them as navigation
                // keys, so they reach OnKeyDown.
                case Keys.Up:
                case Keys.Down:
                case Keys.Shift | Keys.Up:
                case Keys.Shift | Keys.Down:
                    return true;
                default:
                    return base.IsInputKey(keyData);
            }
        }
        protected override void OnKeyDown(KeyEventArgs e)
        {
            switch (e.KeyData)
            {
                case Keys.Up:
                case Keys.Down:
                case Keys.Shift | Keys.Up:
                case Keys.Shift | Keys.Down:
                    // Respond
                    if (Owner != null)
                        Owner.OnKeyDown(e);

                    // Prevent a backup of control (redundant inheritor)
                    e.Handled = true;
                    break;
                default:
                    // Reissue call to existing base 
                    base.OnKeyDown(e);
                    break;
            }
        }
    }

    private const int TextBoxMargin = 10;

    static readonly Color Border1Color = Color.FromArgb(204, 217, 234);
    static readonly Color Border2Color = Color.FromArgb(217, 227, 240);
    static readonly Color GradientStartColor = Color.FromArgb(232, 238, 247);
    static readonly Color GradientEndColor = Color.FromArgb(240, 245, 250);

    internal const string DefaultSearchLabel = "Search items";

    private SearchTextBox TextBox;
    private Label SearchOverlayLabel;

    #region Instance logic

    public SearchToolStripControl()
    {
        InitializeComponent();
        // UserPaint together with double buffering lets OnPaint draw the gradient without flicker.
        SetStyle(ControlStyles.OptimizedDoubleBuffer | ControlStyles.AllPaintingInWmPaint | ControlStyles.UserPaint, true); 

        // Assign properties
        TextBox.Owner = this;
        // This replaces the hint text set by the designer.
        SearchOverlayLabel.Text = DefaultSearchLabel;
        SetUIState();
    }

    #endregion

    #region Content

    /// <summary>
    /// Gets or sets the hint text shown while the search box is empty.
    /// </summary>
    [Browsable(true)]
    [Category("Appearance")]
    public string SearchLabel
    {
        get { return SearchOverlayLabel.Text; }
        set { SearchOverlayLabel.Text = value; }
    }

    /// <summary>
    /// Through its name, the designer calls this to decide whether SearchLabel is written into
    /// designer code. Only a non-default label is written.
    /// </summary>
    private bool ShouldSerializeSearchLabel()
    {
        return SearchLabel != DefaultSearchLabel;
    }

    private void ResetSearchLabel()
    {
        SearchLabel = DefaultSearchLabel;
    }

    #endregion

    #region Layout

    /// <summary>
    /// Keeps the hint label in an italic version of the control font.
    /// </summary>
    protected override void OnFontChanged(EventArgs e)
    {
        base.OnFontChanged(e);
        // A new italic font is built on every font change, so the hint follows the control's font
        // family and size.
        SearchOverlayLabel.Font = new System.Drawing.Font(this.Font, FontStyle.Italic);
    }

    /// <summary>
    /// Gets the size that fits the inner controls.
    /// </summary>
    public override Size GetPreferredSize(Size proposedSize)
    {
        // Layout inner controls
        int txtBoxHeight = TextBox.PreferredHeight;

        // Fit label if needed
        int lblBoxWidth = SearchOverlayLabel.PreferredWidth;

        // Make sure pref size is enough for both inner controls
        Size viewSize = new Size(Math.Max(30,20 + lblBoxWidth + 8), (20 * 1 + txtBoxHeight));

        // Let the parent handle the constraints
        return DrawingUtils.ApplySizeConstraints(viewSize, this.MinimumSize, this.MaximumSize);
    }

    /// <summary>
    /// The height is always forced to the preferred height. Callers can change the width only.
    /// </summary>
    protected override void SetBoundsCore(int x, int y, int width, int height, BoundsSpecified specified)
    {
        // Verify height change
        Size pref = this.PreferredSize;

        // Reset height as necessary
        if (height != pref.Height)
        {
            height = pref.Height;
            specified |= BoundsSpecified.Height;
        }

        // Call base object
        base.SetBoundsCore(x, y, width, height, specified);
    }

    /// <summary>
    /// Responds to the OnLayout event.
    /// </summary>
    protected override void OnLayout(LayoutEventArgs e)
    {
        base.OnLayout(e);

        // Layout inner controls

        // Center textbox vertical
        TextBox.SetBounds(TextBoxMargin,
            DrawingUtils.GetCenteredOffset(this.Height, TextBox.Height),
            this.Width - 20, TextBox.Height);

        // The label is placed over the textbox, 5 px in and nudged up 1 px, so it reads as a
        // placeholder.
        SearchOverlayLabel.SetBounds(TextBox.Left + 5,
            TextBox.Top + DrawingUtils.GetCenteredOffset(TextBox.Height, SearchOverlayLabel.Height) - 1,
            SearchOverlayLabel.Width, SearchOverlayLabel.Height);
    }

    /// <summary>
    /// Shows the hint label only while the search box is empty.
    /// </summary>
    private void SetUIState()
    {
        // true if empty text
        bool isEmpty = string.IsNullOrEmpty(TextBox.Text);

        // Only set if different
        if (SearchOverlayLabel.Visible != isEmpty)
            SearchOverlayLabel.Visible = isEmpty;
    }

    #endregion

    #region Drawing

    /// <summary>
    /// Responds to the Paint event.
    /// </summary>
    protected override void OnPaint(PaintEventArgs e)
    {
        // Forward call
        base.OnPaint(e);

        // Create standard rect
        Rectangle bounds = new Rectangle(0, 0, this.Width, this.Height - 2);

        // Create a path
        GraphicsPath path = new GraphicsPath();
        path.AddRectangle(bounds);

        // Create a path brush
        PathGradientBrush pathBrush = new PathGradientBrush(path);
        // The fill fades from white at the centre to GradientEndColor at the edges.
        pathBrush.SurroundColors = new Color[] { GradientEndColor };
        pathBrush.CenterColor = Color.White;

        // Fill rectangle with path color
        e.Graphics.FillRectangle(pathBrush, bounds);

        // Draw borders around rect
        e.Graphics.DrawLine(new Pen(Border1Color), 0, this.Height - 1, this.Width, this.Height - 1);
        // Two 1 px lines along the bottom rows form the border, with the darker colour lowest.
        e.Graphics.DrawLine(new Pen(Border2Color), 0, this.Height - 2, this.Width, this.Height - 2);
    }

    /// <summary>
    /// Handles text changes of the inner textbox.
    /// </summary>
    private void TextBox_TextChanged(object sender, EventArgs e)
    {
        // Toggle display of search over label
        SetUIState();

        // Forward to Owner for handling
        this.OnTextChanged(e);
    }

    #endregion

    #region Commands

    /// <summary>
    /// Responds to search label clicks.
    /// </summary>
    private void SearchOverlayLabel_Click(object sender, EventArgs e)
    {
        // Set focus on TextBox control
        TextBox.Focus();
    }

    /// <summary>
    /// Gets the text of the internal textbox control
    /// </summary>
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    [Browsable(false)]
    public override string Text
    {
        get
        {
            // get the text property of the textbox control
            return TextBox.Text;
        }
        set
        {
            // set the value the text property of the textbox control
            TextBox.Text = value;

            // Reset UI to item events
            SetUIState();
        }
    }

    /// <summary>
    /// Focus on sub control when get focus.
    /// </summary>
    protected override void OnEnter(System.EventArgs e)
    {
        base.OnEnter(e);
        // Focus is passed straight to the textbox, so keyboard input always lands there.
        this.TextBox.Focus();
    }
    #endregion

    #region Component Designer generated code

    private void InitializeComponent()
    {
        this.TextBox = new SearchToolStripControl.SearchTextBox();
        this.SearchOverlayLabel = new System.Windows.Forms.Label();
        this.SuspendLayout();
        // 
        // TextBox
        // 
        this.TextBox.Location = new System.Drawing.Point(79, 31);
        this.TextBox.Name = "TextBox";
        this.TextBox.Size = new System.Drawing.Size(188, 20);
        this.TextBox.TabIndex = 0;
        this.TextBox.TextChanged += new System.EventHandler(this.TextBox_TextChanged);
        // 
        // SearchOverlayLabel
        // 
        this.SearchOverlayLabel.AutoSize = true;
        this.SearchOverlayLabel.BackColor = System.Drawing.SystemColors.Window;
        this.SearchOverlayLabel.Cursor = System.Windows.Forms.Cursors.IBeam;
        this.SearchOverlayLabel.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
        this.SearchOverlayLabel.ForeColor = System.Drawing.SystemColors.ControlDark;
        this.SearchOverlayLabel.Location = new System.Drawing.Point(105, 34);
        this.SearchOverlayLabel.Margin = new System.Windows.Forms.Padding(0);
        this.SearchOverlayLabel.Name = "SearchOverlayLabel";
        this.SearchOverlayLabel.Size = new System.Drawing.Size(83, 13);
        this.SearchOverlayLabel.TabIndex = 1;
        this.SearchOverlayLabel.Text = "Search for items";
        this.SearchOverlayLabel.Visible = false;
        this.SearchOverlayLabel.Click += new System.EventHandler(this.SearchOverlayLabel_Click);
        // 
        // SearchToolStripControl
        // 
        this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
        this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
        this.Controls.Add(this.SearchOverlayLabel);
        this.Controls.Add(this.TextBox);
        this.Name = "SearchToolStripControl";
        this.Size = new System.Drawing.Size(408, 98);
        this.ResumeLayout(false);
        this.PerformLayout();
    }

    #endregion
}
