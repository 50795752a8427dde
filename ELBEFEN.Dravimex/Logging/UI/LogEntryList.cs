/*
 * Shows a collection of log entries in a virtual-mode details ListView with type, date, time and
 * subject columns, and reports which entry is selected. The ListView holds no rows itself: _items
 * caches one row per entry index, and GetVirtualItem builds a row the first time
 * RetrieveVirtualItem, CacheVirtualItems or the selection asks for it. Assigning LogEntries resets
 * the cache and the list size and subscribes to the collection's Changed event. That handler
 * clears the cache and keeps the selection on the first row when it was there. Selection changes
 * are raised as SelectedLogEntryChanged.
 */
using System;
using System.Collections;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace ELBEFEN.Dravimex.Logging.UI
{
	public class LogEntryList : System.Windows.Forms.UserControl
	{
		#region Private Classes
		class EntryListSorter : IComparer
		{
			#region IComparer Members

			public int Compare(object x, object y)
			{
				return this.Compare((ListViewItem)x,(ListViewItem)y);
			}

			#endregion

			public int Compare(ListViewItem x, ListViewItem y)
			{
				// Negating the comparison puts later events first: an entry at 10:00 compared with
				// one at 09:00 yields -1, so it sorts ahead.
				return (-x.LogEntry.EventTime.CompareTo(y.LogEntry.EventTime));
			}
	
		}

		/// <summary>
		/// Row that keeps the entry it was built from, so a selected index leads back to its
		/// LogEntry.
		/// </summary>
		class ListViewItem : System.Windows.Forms.ListViewItem
		{
			public readonly LogEntry LogEntry;
	
			public ListViewItem(LogEntry logEntry) : base()
			{
				this.LogEntry = logEntry;
				this.Text = LoggingTools.GetTypeName(this.LogEntry.Type);
				this.SubItems.Add(this.LogEntry.EventTime.ToString("MM/dd/yy"));
				this.SubItems.Add(this.LogEntry.EventTime.ToString("h:mm:ss tt"));
				this.SubItems.Add(this.LogEntry.Subject);
				// Image indices follow the key names set on Iml: 0 Error, 1 Informational, 2
				// Warning. The alias names in LogEntryTypes share these values and take the same
				// cases; any other value leaves the image unset.
				switch (this.LogEntry.Type)
				{
					case LogEntryTypes.Informational:
						this.ImageIndex = 1;
						break;
					case LogEntryTypes.Warning:
						this.ImageIndex = 2;
						break;
					case LogEntryTypes.Error:
						this.ImageIndex = 0;
						break;
				}
			}
		}
		#endregion

		#region Private fields
		private LogEntryCollection _entries;
		/// <summary>
		/// Row cache parallel to the entry collection; a null slot means the row is built on the
		/// next request. It is null while no non-null collection is assigned, and the list size is
		/// then zero, so no row is requested.
		/// </summary>
		private ListViewItem[] _items;
		#endregion

		#region User controls
		private System.ComponentModel.IContainer components;
		private System.Windows.Forms.ListView EntryList;
		private System.Windows.Forms.ColumnHeader TypeColumn;
		private System.Windows.Forms.ColumnHeader EventDateColumn;
		private System.Windows.Forms.ColumnHeader EventTimeColumn;
		private System.Windows.Forms.ColumnHeader SubjectColumn;
		private System.Windows.Forms.ImageList Iml;
		#endregion

		#region Public Events
		public event EventHandler SelectedLogEntryChanged;
		#endregion

		#region Constructors and Destructors
		public LogEntryList()
		{
			// This call is required by the Windows.Forms Designer.
			InitializeComponent();

			this.EntryList.RetrieveVirtualItem += new RetrieveVirtualItemEventHandler(EntryList_RetrieveVirtualItem);
			this.EntryList.CacheVirtualItems += new CacheVirtualItemsEventHandler(EntryList_CacheVirtualItems);

			this._entries = new LogEntryCollection();
		}

		/// <summary>
		/// Builds a row at most once per index until the cache is cleared; later calls return the
		/// same object.
		/// </summary>
		private ListViewItem GetVirtualItem(int index)
		{
			if (this._items[index] == null)
			{
				this._items[index] = new ListViewItem(this._entries[index]);
			}
			return this._items[index];
		}

		private void EntryList_RetrieveVirtualItem(object sender, RetrieveVirtualItemEventArgs e)
		{
			if (e.ItemIndex < this._entries.Count)
			{
				e.Item = this.GetVirtualItem(e.ItemIndex);
			}
		}

		private void EntryList_CacheVirtualItems(object sender, CacheVirtualItemsEventArgs e)
		{
			// EndIndex is inclusive, so a range of 10 to 19 prebuilds ten rows before the ListView
			// draws them.
			for (int i = e.StartIndex; i <= e.EndIndex; i++)
			{
				this.GetVirtualItem(i);
			}
		}
		#endregion

		#region Public Properties
		[Browsable(false)]	
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public LogEntryCollection LogEntries
		{
			get
			{
				return this._entries;
			}
			set
			{
				// Detaches from the old collection first, so its later changes no longer rebuild
				// this list.
				if (this._entries != null)
				{
					this._entries.Changed -= new System.EventHandler(_entries_Changed);
				}

				// A null assignment is replaced by an empty collection, so the getter never
				// returns null.
				if (value == null)
				{
					this.EntryList.VirtualListSize = 0;
					this._entries = new LogEntryCollection();
					this._items = null;
					this.OnSelectedLogEntryChanged(EventArgs.Empty);
				}
				else
				{
					this._entries = value;
					this._entries.Changed += new System.EventHandler(_entries_Changed);
					
					int itemCount = this._entries.Count;
					// The cache is sized before VirtualListSize, so any row the ListView requests
					// for the new size has a slot.
					this._items = new ListViewItem[itemCount];
					this.EntryList.VirtualListSize = itemCount;
					if (itemCount > 0)
					{
						// Selecting row 0 builds that row through RetrieveVirtualItem; the event
						// is then raised explicitly in both branches.
						this.EntryList.Items[0].Selected = true;
						this.EntryList.Refresh();
					}
					this.OnSelectedLogEntryChanged(EventArgs.Empty);
				}
			}
		}

		private void _entries_Changed(object sender, EventArgs e)
		{
			// Both values are read before the cache is cleared, because afterwards _items[0] would
			// be null and the match with the old first row would be lost.
			bool selectionIsEmpty = (this.SelectedLogEntry == null);
			bool shouldSelectFirstItem = (!selectionIsEmpty && 
				this._items.Length > 0 && 
				this._items[0] != null &&
				this.SelectedLogEntry == this._items[0].LogEntry);
			
			int itemCount = this._entries.Count;
			
			// Entries may have moved to other indices, so every cached row is dropped and rebuilt
			// on demand. When the count shrinks, slots past the count are never requested because
			// VirtualListSize caps the indices.
			if (this._items.Length < itemCount)
			{
				Array.Resize<ListViewItem>(ref this._items, itemCount);
			}
			Array.Clear(this._items, 0, this._items.Length);
			
			this.EntryList.VirtualListSize = itemCount;
			// All entries are gone while something was selected, so listeners are told and can
			// read the now empty selection.
			if (itemCount == 0 && !selectionIsEmpty)
			{
				this.OnSelectedLogEntryChanged(EventArgs.Empty);
				return;
			}
			// Keeps row 0 selected when it was selected before, and picks row 0 when nothing is
			// selected but rows exist.
			if (shouldSelectFirstItem || (this.SelectedItem == null && itemCount > 0))
			{
				this.EntryList.Items[0].Selected = true;
				this.OnSelectedLogEntryChanged(EventArgs.Empty);
			}
		}

		[Browsable(false)]	
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		private ListViewItem SelectedItem
		{
			get
			{
				// MultiSelect is off, so at most one index is selected, and the first one is the
				// selection.
				if (this.EntryList.SelectedIndices.Count == 0)
				{
					return null;
				}
				else
				{
					return this.GetVirtualItem(this.EntryList.SelectedIndices[0]);
				}
			}
		}

		[Browsable(false)]	
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public LogEntry SelectedLogEntry
		{
			get
			{
				ListViewItem selectedItem = this.SelectedItem;
				if (selectedItem == null)
				{
					return null;
				}
				else
				{
					return selectedItem.LogEntry;
				}
			}
		}
		#endregion

		#region Private event handler

		private void EntryList_SelectedIndexChanged(object sender, EventArgs e)
		{
			this.OnSelectedLogEntryChanged(e);
		}

		#endregion

		#region Protected Event Dispatchers
		protected virtual void OnSelectedLogEntryChanged(EventArgs e)
		{
			if (this.SelectedLogEntryChanged != null)
			{
				this.SelectedLogEntryChanged(this,e);
			}
		}
		#endregion

		/// <summary> 
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if (components != null) 
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}

		#region Component Designer generated code
		/// <summary> 
		/// Required method for Designer support - do not modify 
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(LogEntryList));
			this.EntryList = new System.Windows.Forms.ListView();
			this.TypeColumn = new System.Windows.Forms.ColumnHeader();
			this.EventDateColumn = new System.Windows.Forms.ColumnHeader();
			this.EventTimeColumn = new System.Windows.Forms.ColumnHeader();
			this.SubjectColumn = new System.Windows.Forms.ColumnHeader();
			this.Iml = new System.Windows.Forms.ImageList(this.components);
			this.SuspendLayout();
			// 
			// EntryList
			// 
			this.EntryList.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
            this.TypeColumn,
            this.EventDateColumn,
            this.EventTimeColumn,
            this.SubjectColumn});
			this.EntryList.Dock = System.Windows.Forms.DockStyle.Fill;
			this.EntryList.FullRowSelect = true;
			this.EntryList.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable;
			this.EntryList.HideSelection = false;
			this.EntryList.LargeImageList = this.Iml;
			this.EntryList.Location = new System.Drawing.Point(0, 0);
			this.EntryList.MultiSelect = false;
			this.EntryList.Name = "EntryList";
			this.EntryList.Size = new System.Drawing.Size(554, 404);
			this.EntryList.SmallImageList = this.Iml;
			this.EntryList.TabIndex = 1;
			this.EntryList.TileSize = new System.Drawing.Size(16, 16);
			this.EntryList.UseCompatibleStateImageBehavior = false;
			this.EntryList.View = System.Windows.Forms.View.Details;
			this.EntryList.VirtualMode = true;
			this.EntryList.SelectedIndexChanged += new System.EventHandler(this.EntryList_SelectedIndexChanged);
			// 
			// TypeColumn
			// 
			this.TypeColumn.Tag = "";
			this.TypeColumn.Text = "Type";
			this.TypeColumn.Width = 95;
			// 
			// EventDateColumn
			// 
			this.EventDateColumn.Text = "Date";
			this.EventDateColumn.Width = 75;
			// 
			// EventTimeColumn
			// 
			this.EventTimeColumn.Tag = "";
			this.EventTimeColumn.Text = "Time";
			this.EventTimeColumn.Width = 75;
			// 
			// SubjectColumn
			// 
			this.SubjectColumn.Tag = "100%";
			this.SubjectColumn.Text = "Subject";
			this.SubjectColumn.Width = 277;
			// 
			// Iml
			// 
			this.Iml.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("Iml.ImageStream")));
			this.Iml.TransparentColor = System.Drawing.Color.Transparent;
			this.Iml.Images.SetKeyName(0, "Error");
			this.Iml.Images.SetKeyName(1, "Informational");
			this.Iml.Images.SetKeyName(2, "Warning");
			// 
			// LogEntryList
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.Controls.Add(this.EntryList);
			this.Name = "LogEntryList";
			this.Size = new System.Drawing.Size(554, 404);
			this.ResumeLayout(false);

		}
		#endregion
	}
}
