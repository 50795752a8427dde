using System;
using System.Windows.Forms;
using System.Drawing;

/// <summary>
/// Represents a selectable menu item, the text of which can be searched for
/// matches.
/// </summary>
internal class SearchTargetMenuItem : ToolStripMenuItem
{
    /// <summary>
    /// Checks whether the item text has a match for searchText
    /// </summary>
    /// <param name="searchText">
    /// search string
    /// </param>
    /// <param name="defaultMatch">
    /// search result flag default value to return
    /// </param>
    /// <returns>
    /// true on match in item, false otherwise
    /// </returns>
    internal protected virtual bool IsSearchMatch(string searchText, ref bool defaultMatch)
    {
        // if Text equals null, return false
        if (this.Text == null)
            return false;

        // Case is ignored and the comparison is ordinal, so "SCAN" matches "Scanner". An empty
        // searchText matches any non-null Text because IndexOf returns 0. defaultMatch is left
        // unchanged here, so callers get back whatever value they passed in.
        return (this.Text.IndexOf(searchText, StringComparison.OrdinalIgnoreCase) >= 0);
    }

    /// <summary>
    /// method to get pref. size (combo size)
    /// </summary>
    /// <param name="g">
    /// graphics to base size on
    /// </param>
    /// <returns>
    /// preferred size
    /// </returns>
    internal Size GetPreferredSize(Graphics g)
    {
        // if Owner is not null, return new Size instance
        if(this.Owner != null)
        {
            // Size of the Empty
            Size txtSize = Size.Empty;

            // if Text is not null or empty string
            if(!string.IsNullOrEmpty(this.Text))
            {
                // measure Text
                txtSize = TextRenderer.MeasureText(g,this.Text,this.Font);
            }

            // Get Owner's padding
            Padding pad = this.Owner.Padding;

            // return new Size instance
            return new Size(pad.Horizontal + txtSize.Width, this.Owner.Padding.Vertical + txtSize.Height);
        }

        // return empty size
        return Size.Empty;
    }
}
