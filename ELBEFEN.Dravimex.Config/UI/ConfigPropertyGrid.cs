/*
 * Wraps a Windows Forms PropertyGrid that displays one configuration module, categorized and
 * without a toolbar, and adds a right-click "Reset/Clear" command. Assigning ConfigModule sets the
 * grid's selected object. The context menu opens only when the selected row's property descriptor
 * reports it can reset, and the click handler repeats that check before resetting.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;

namespace ELBEFEN.Dravimex.Config.UI
{
    public class ConfigPropertyGrid : UserControl
    {
        #region [ Members ]

        ComponentModel.ConfigModule _module = null;

        private System.ComponentModel.IContainer components = null;
        private PropertyGrid PropGrid;
        private ContextMenuStrip PropGridContextMenu;
        private ToolStripMenuItem resetToolStripMenuItem;

        #endregion

        # region [ Constructors ]

        public ConfigPropertyGrid()
        {
            InitializeComponent();
        }

        #endregion

        #region [ Properties ]

        internal ComponentModel.ConfigModule ConfigModule
        {
            get { return _module; }
            set
            {
                _module = value;
                // Assigning null leaves the grid empty.
                PropGrid.SelectedObject = _module;
            }
        }

        #endregion

        private void PropGridContextMenu_Opening(object sender, System.ComponentModel.CancelEventArgs e)
        {
            GridItem item = PropGrid.SelectedGridItem;

            // Category rows and other items without a descriptor, or properties that cannot reset,
            // cancel the menu so it never offers a command that would do nothing.
            if (item != null && item.PropertyDescriptor != null && item.PropertyDescriptor.CanResetValue(PropGrid.SelectedObject)) return; // Ok

            e.Cancel = true; // Everything else is bad...
        }

        private void resetToolStripMenuItem_Click(object sender, EventArgs e)
        {
            GridItem item = PropGrid.SelectedGridItem;

            if (item != null && item.PropertyDescriptor != null && item.PropertyDescriptor.CanResetValue(PropGrid.SelectedObject))
            {
                item.PropertyDescriptor.ResetValue(PropGrid.SelectedObject);
                // Selected again so the row stays the current item after its value changes.
                item.Select();
            }
        }

        #region [ Component Designer generated code ]

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
                components.Dispose();

            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.PropGrid = new PropertyGrid();
            this.PropGridContextMenu = new ContextMenuStrip(this.components);
            this.resetToolStripMenuItem = new ToolStripMenuItem();
            this.PropGridContextMenu.SuspendLayout();
            this.SuspendLayout();
            // 
            // PropGrid
            // 
            this.PropGrid.ContextMenuStrip = this.PropGridContextMenu;
            this.PropGrid.Dock = DockStyle.Fill;
            this.PropGrid.Location = new Point(0, 0);
            this.PropGrid.Name = "PropGrid";
            this.PropGrid.PropertySort = PropertySort.Categorized;
            this.PropGrid.Size = new Size(368, 514);
            this.PropGrid.TabIndex = 0;
            this.PropGrid.ToolbarVisible = false;
            // 
            // PropGridContextMenu
            // 
            this.PropGridContextMenu.Items.AddRange(new ToolStripItem[] {
                this.resetToolStripMenuItem});
            this.PropGridContextMenu.Name = "PropGridContextMenu";
            this.PropGridContextMenu.Size = new Size(114, 26);
            this.PropGridContextMenu.Opening += new System.ComponentModel.CancelEventHandler(this.PropGridContextMenu_Opening);
            // 
            // resetToolStripMenuItem
            // 
            this.resetToolStripMenuItem.Name = "resetToolStripMenuItem";
            this.resetToolStripMenuItem.Size = new Size(152, 22);
            this.resetToolStripMenuItem.Text = "Reset/Clear";
            this.resetToolStripMenuItem.Click += new EventHandler(this.resetToolStripMenuItem_Click);
            // 
            // ConfigPropertyGrid
            // 
            this.AutoScaleDimensions = new SizeF(6F, 13F);
            this.AutoScaleMode = AutoScaleMode.Font;
            this.Controls.Add(this.PropGrid);
            this.Name = "ConfigPropertyGrid";
            this.Size = new Size(368, 514);
            this.PropGridContextMenu.ResumeLayout(false);
            this.ResumeLayout(false);
        }

        #endregion
    }
}
