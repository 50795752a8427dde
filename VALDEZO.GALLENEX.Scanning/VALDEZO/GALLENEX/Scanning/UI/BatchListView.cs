/*
 * Shows scan batches as rows of a details-mode list, grouped by the database each batch belongs
 * to, and re-raises the list's selection, click, double-click and Enter-key events carrying the
 * affected ScanBatch. Each row is a private item subclass that holds its batch; assigning that
 * batch rebuilds the row's cells and gets or creates its group through GetGroup on the owning
 * control. Rows added through the public methods are matched against existing rows by the batch's
 * ID value, not by reference. Column widths are recomputed on every layout of the inner list so
 * the comments column takes up the width that is left.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows.Forms;

using VALDEZO.GALLENEX.Scanning.Common;

namespace VALDEZO.GALLENEX.Scanning.UI
{
	public class BatchListView : UserControl
	{
		private IContainer components;

		private System.Windows.Forms.ListView BatchList;
		private System.Windows.Forms.ColumnHeader columnHeader1;
		private System.Windows.Forms.ColumnHeader columnHeader2;
		private System.Windows.Forms.ColumnHeader columnHeader3;
		private System.Windows.Forms.ColumnHeader CommentColumn;
		
		
		public event EventHandler SelectedBatchChanged;

		public delegate void BatchMouseEventHandler(object sender, BatchMouseEventArgs e);
		public event BatchMouseEventHandler BatchClick;

		public delegate void BatchEventHandler(object sender, BatchEventArgs e);
		public event BatchEventHandler BatchDoubleClick;
		public event BatchEventHandler BatchEnterKey;

		
		public class BatchEventArgs : EventArgs
		{
			public readonly ScanBatch Batch;
			
			public BatchEventArgs(ScanBatch batch)
			{
				Batch = batch;
			}
		}
		
		/// <summary>
		/// Copies button, click count, position and wheel delta from the original mouse event and
		/// adds the batch under the cursor.
		/// </summary>
		public class BatchMouseEventArgs : MouseEventArgs
		{
			public readonly ScanBatch Batch;
			public BatchMouseEventArgs(ScanBatch batch, MouseEventArgs e)
				:base(e.Button, e.Clicks, e.X, e.Y, e.Delta)
			{
				Batch = batch;
			}
		}

		
		private class BatchListViewItem : ListViewItem
		{
			private BatchListView _parent;
			private ScanBatch _batch;
		
			/// <summary>
			/// The parent must be stored before Batch is assigned, because the Batch setter calls
			/// the parent's GetGroup.
			/// </summary>
			public BatchListViewItem(BatchListView parent, ScanBatch batch)
				:base()
			{
				_parent = parent;
				Batch = batch;
			}

			public ScanBatch Batch
			{
				get
				{
					return _batch;
				}
				
				set
				{
					// Reassigning a batch regroups the row and rewrites every cell, so a changed
					// database moves the row into a different group.
					_batch = value;
					
					// set the database.
					Group = _parent.GetGroup(_batch.Database);
					
					// Cleared so that reassigning a batch replaces the cells after the first
					// rather than appending more; the cells added below must stay in the same
					// order as the column headers.
					SubItems.Clear();
					Text = Batch.TimeStarted.Value.ToString("M/d/yy hh:mm tt");
					if (Batch.BatchType != null)
					{
						SubItems.Add(Batch.BatchType.Description.Value);
					}
					else
					{
						SubItems.Add(string.Empty);
					}
					SubItems.Add(Batch.WindowsUser.Value);
					SubItems.Add(Batch.UserComments.Value);
				}
			}
		}
		
		
		public BatchListView()
		{
			InitializeComponent();
			SizeColumns();
		}
		
		[DefaultValue(false)]
		public bool HideSelection
		{
			get
			{
				return BatchList.HideSelection;
			}
			
			set
			{
				BatchList.HideSelection = value;
			}
		}
		
		/// <summary>
		/// Integer example with the designer width 444 and 4 columns: spaceLeft is 419, columnWidth
		/// is 419 / 2 / 3 = 69, the three other columns get 69 each and comments gets 419 - 207 =
		/// 212. When the control is so narrow that columnWidth is 0 or less, the widths are left
		/// unchanged.
		/// </summary>
		private void SizeColumns()
		{
			if (BatchList.Columns.Count > 0)
			{
				int spaceLeft = BatchList.Width - 25;
				
				// attempt to divide evenly.
				int columnWidth = spaceLeft / 2 / (BatchList.Columns.Count - 1);
				if (columnWidth > 0)
				{
					// first size all the initial columns.
					foreach (ColumnHeader column in BatchList.Columns)
					{
						if (column != CommentColumn)
							column.Width = columnWidth;
					}
					
					// now size the comments column to take up the rest.
					CommentColumn.Width = spaceLeft - columnWidth * (BatchList.Columns.Count - 1);
				}
			}
		}
		
		/// <summary>
		/// Re-run on each layout so resizing the control keeps the comments column filling the
		/// remaining width.
		/// </summary>
		private void BatchList_Layout(object sender, LayoutEventArgs e)
		{
			SizeColumns();
		}
		
		[Browsable(false)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public ScanBatch[] Batches
		{
			get
			{
				// Returns batches in display order; the cast assumes every row was created as a
				// BatchListViewItem.
				List<ScanBatch> batches = new List<ScanBatch>(BatchList.Items.Count);
				foreach (BatchListViewItem batchItem in BatchList.Items)
				{
					batches.Add(batchItem.Batch);
				}
				return batches.ToArray();
			}
			
			set
			{
				// EndUpdate sits in finally so redrawing resumes even if building a row throws.
				BatchList.BeginUpdate();
				try
				{
					BatchList.Items.Clear();
					// Groups are cleared too, so databases absent from the new set leave no empty
					// groups; a null value just leaves the list empty.
					BatchList.Groups.Clear();
					
					if (value != null)
					{
						BatchListViewItem item;
						foreach (ScanBatch batch in value)
						{
							item = new BatchListViewItem(this, batch);
							BatchList.Items.Add(item);
						}	// end: batch enumeration.
					}}
				
				finally
				{
					BatchList.EndUpdate();
				}
			}
		}

		/// <summary>
		/// A negative index appends; any other index inserts at that position. Selecting here
		/// raises SelectedBatchChanged through the list's selection event.
		/// </summary>
		public void AddBatch(int index, ScanBatch batch, bool select)
		{
			BatchListViewItem batchItem = new BatchListViewItem(this, batch);
			if (index < 0)
			{
				BatchList.Items.Add(batchItem);
			}
			else
			{
				BatchList.Items.Insert(index, batchItem);
			}
			
			if (select)
				batchItem.Selected = true;
		}
		
		/// <summary>
		/// Matches on ID value; a found row is rebuilt in place, otherwise the batch is appended.
		/// </summary>
		public void UpdateBatch(ScanBatch batch, bool select)
		{
			// if exists, replace exising version.
			foreach (BatchListViewItem batchItem in BatchList.Items)
			{
				if (batchItem.Batch.ID.Value == batch.ID.Value)
				{
					batchItem.Batch = batch;
					if (select)
						batchItem.Selected = true;
					return;
				}
			}
			
			// otherwise, add to the end.
			AddBatch(-1, batch, select);
		}
		
		public void RemoveBatch(ScanBatch batch)
		{
			// remove any items with matching id.
			int index = 0;
			foreach (BatchListViewItem batchItem in BatchList.Items)
			{
				if (batchItem.Batch.ID.Value == batch.ID.Value)
				{
					// The index is counted alongside the enumeration, and break stops enumerating
					// right after the collection changes, so only the first row with a matching ID
					// is removed.
					BatchList.Items.RemoveAt(index);
					break;
				}
				index++;
			}
		}
		
		/// <summary>
		/// The key is the database name, or empty when there is no database; lookup ignores case,
		/// so names differing only in case share one group.
		/// </summary>
		private ListViewGroup GetGroup(GALLENEXDatabase database)
		{
			string key = string.Empty;
			if (database != null)
				key = database.Name;
			foreach (ListViewGroup group in BatchList.Groups)
			{
				if (string.Equals(group.Name, key, StringComparison.OrdinalIgnoreCase))
					return group;
			}
			
			// create new one.
			ListViewGroup newGroup = null;
			if (database == null)
				newGroup = new ListViewGroup(key, "(No Database)");
			else
				newGroup = new ListViewGroup(key, database.ToString());
			BatchList.Groups.Add(newGroup);
			return newGroup;
		}
		
		private void BatchList_SelectedIndexChanged(object sender, EventArgs e)
		{
			OnSelectedBatchChanged(e);
		}
		
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		[Browsable(false)]
		public ScanBatch SelectedBatch
		{
			get
			{
				// Returns the first selected row's batch, or null when nothing is selected.
				if (BatchList.SelectedItems != null && BatchList.SelectedItems.Count > 0) 
				{
					return ((BatchListViewItem)BatchList.SelectedItems[0]).Batch;
				}
				else
				{
					return null;
				}
			}
			
			set
			{
				// Clearing first means a null value or an ID with no matching row leaves nothing
				// selected.
				BatchList.SelectedItems.Clear();
				if (value != null)
				{
					foreach (BatchListViewItem batchItem in BatchList.Items)
					{
						if (batchItem.Batch.ID.Value == value.ID.Value)
						{
							batchItem.Selected = true;
							break;
						}
					}
				}
			}
		}
		
		protected virtual void OnSelectedBatchChanged(EventArgs e)
		{
			if (SelectedBatchChanged != null)
			{
				SelectedBatchChanged(this, e);
			}
		}

		private void BatchList_MouseClick(object sender, MouseEventArgs e)
		{
			// Hit-testing means clicks on empty space below the rows raise no batch event.
			ListViewHitTestInfo hitTest = BatchList.HitTest(e.X, e.Y);
			if (hitTest != null && hitTest.Item != null)
			{
				OnBatchClick(new BatchMouseEventArgs(((BatchListViewItem)hitTest.Item).Batch, e));
			}
		}
		
		protected virtual void OnBatchClick(BatchMouseEventArgs e)
		{
			if (BatchClick != null)
			{
				BatchClick(this, e);
			}
		}

		private void BatchList_MouseDoubleClick(object sender, MouseEventArgs e)
		{
			ListViewHitTestInfo hitTest = BatchList.HitTest(e.X, e.Y);
			if (hitTest != null && hitTest.Item != null)
			{
				OnBatchDoubleClick(new BatchEventArgs(((BatchListViewItem)hitTest.Item).Batch));
			}
		}
		
		protected virtual void OnBatchDoubleClick(BatchEventArgs e)
		{
			if (BatchDoubleClick != null)
			{
				BatchDoubleClick(this, e);
			}
		}

		private void BatchList_KeyDown(object sender, KeyEventArgs e)
		{
			// KeyData includes modifiers, so only a plain Enter with a selected batch is
			// forwarded.
			if (e.KeyData == Keys.Enter && SelectedBatch != null)
			{
				OnBatchEnterKey(new BatchEventArgs(SelectedBatch));
			}
		}
		
		protected virtual void OnBatchEnterKey(BatchEventArgs e)
		{
			if (BatchEnterKey != null)
			{
				BatchEnterKey(this, e);
			}
		}
		
		protected override void OnEnter(EventArgs e)
		{
			// Forwards focus to the inner list so keystrokes such as Enter reach its KeyDown
			// handler.
			BatchList.Focus();
			base.OnEnter (e);
		}

		protected override void Dispose(bool disposing)
		{
			if (disposing)
			{
				if (components != null)
				{
					components.Dispose();
				}
			}
			base.Dispose(disposing);
		}
		
		#region Component Designer generated code
		/// <summary>
		/// The event hookups below are what connect the inner list to this control's batch events
		/// and column sizing.
		/// </summary>
		private void InitializeComponent()
		{
			this.BatchList = new System.Windows.Forms.ListView();
			this.columnHeader1 = new System.Windows.Forms.ColumnHeader();
			this.columnHeader2 = new System.Windows.Forms.ColumnHeader();
			this.columnHeader3 = new System.Windows.Forms.ColumnHeader();
			this.CommentColumn = new System.Windows.Forms.ColumnHeader();
			this.SuspendLayout();
			// 
			// BatchList
			// 
			this.BatchList.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
									this.columnHeader1,
									this.columnHeader2,
									this.columnHeader3,
									this.CommentColumn});
			this.BatchList.Dock = System.Windows.Forms.DockStyle.Fill;
			this.BatchList.FullRowSelect = true;
			this.BatchList.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable;
			this.BatchList.HideSelection = false;
			this.BatchList.Location = new System.Drawing.Point(0, 0);
			this.BatchList.MultiSelect = false;
			this.BatchList.Name = "BatchList";
			this.BatchList.Size = new System.Drawing.Size(444, 213);
			this.BatchList.TabIndex = 0;
			this.BatchList.UseCompatibleStateImageBehavior = false;
			this.BatchList.View = System.Windows.Forms.View.Details;
			this.BatchList.MouseDoubleClick += new System.Windows.Forms.MouseEventHandler(this.BatchList_MouseDoubleClick);
			this.BatchList.MouseClick += new System.Windows.Forms.MouseEventHandler(this.BatchList_MouseClick);
			this.BatchList.SelectedIndexChanged += new System.EventHandler(this.BatchList_SelectedIndexChanged);
			this.BatchList.Layout += new System.Windows.Forms.LayoutEventHandler(this.BatchList_Layout);
			this.BatchList.KeyDown += new System.Windows.Forms.KeyEventHandler(this.BatchList_KeyDown);
			// 
			// columnHeader1
			// 
			this.columnHeader1.Text = "Batch Date";
			this.columnHeader1.Width = 100;
			// 
			// columnHeader2
			// 
			this.columnHeader2.Text = "Type";
			this.columnHeader2.Width = 110;
			// 
			// columnHeader3
			// 
			this.columnHeader3.Text = "User";
			// 
			// CommentColumn
			// 
			this.CommentColumn.Text = "Comments";
			// 
			// BatchListView
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.Controls.Add(this.BatchList);
			this.Name = "BatchListView";
			this.Size = new System.Drawing.Size(444, 213);
			this.ResumeLayout(false);
		}
		#endregion
	}
}
