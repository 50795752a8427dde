/*
 * Stacks a LogEntryList above a detail view for one entry and keeps the detail view on whichever
 * entry the list has selected. The list's SelectedLogEntryChanged handler copies the selection
 * into EntryControl and re-raises the event from this control, so owners see a single event
 * source.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace ELBEFEN.Dravimex.Logging.UI
{
	public class LogListViewer : System.Windows.Forms.UserControl
	{
		#region User controls
		private System.ComponentModel.IContainer components;
		private System.Windows.Forms.GroupBox groupBox1;
		private LogEntryView EntryControl;
		private System.Windows.Forms.SplitContainer DetailContainer;
		private LogEntryList EntryList;
		#endregion

		#region Public Events
		public event EventHandler SelectedLogEntryChanged;
		#endregion

		#region Constructors and Destructors
		public LogListViewer()
		{
			// This call is required by the Windows.Forms Designer.
			InitializeComponent();
		}
		#endregion

		#region Public Properties
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		[Browsable(false)]	
		public LogEntryCollection LogEntries
		{
			get
			{
				return this.EntryList.LogEntries;
			}
			set
			{
				this.EntryList.LogEntries = value;
				// The list raises its selection event while taking the new collection, which
				// normally updates the detail view. If the detail view still shows a different
				// entry, the handler is called directly, and subscribers then get null event args.
				if (this.EntryControl.LogEntry != this.SelectedLogEntry)
				{
					this.EntryList_SelectedLogEntryChanged(null,null);
				}
			}
		}

		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		[Browsable(false)]	
		public LogEntry SelectedLogEntry
		{
			get
			{
				return this.EntryList.SelectedLogEntry;
			}
		}

		private void EntryList_SelectedLogEntryChanged(object sender, EventArgs e)
		{
			this.EntryControl.LogEntry = this.SelectedLogEntry;
			if (this.SelectedLogEntryChanged != null)
			{
				this.SelectedLogEntryChanged(this,e);
			}
		}

		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		[Browsable(false)]
		public int SplitterDistance
		{
			// Height in pixels of the list panel, since the split is horizontal; the designer
			// starts it at 317.
			get
			{
				return this.DetailContainer.SplitterDistance;
			}
			set
			{
				this.DetailContainer.SplitterDistance = value;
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
			this.groupBox1 = new System.Windows.Forms.GroupBox();
			this.EntryControl = new ELBEFEN.Dravimex.Logging.UI.LogEntryView();
			this.DetailContainer = new System.Windows.Forms.SplitContainer();
			this.EntryList = new ELBEFEN.Dravimex.Logging.UI.LogEntryList();
			this.groupBox1.SuspendLayout();
			this.DetailContainer.Panel1.SuspendLayout();
			this.DetailContainer.Panel2.SuspendLayout();
			this.DetailContainer.SuspendLayout();
			this.SuspendLayout();
			// 
			// groupBox1
			// 
			this.groupBox1.Controls.Add(this.EntryControl);
			this.groupBox1.Dock = System.Windows.Forms.DockStyle.Fill;
			this.groupBox1.Location = new System.Drawing.Point(0, 0);
			this.groupBox1.Name = "groupBox1";
			this.groupBox1.Size = new System.Drawing.Size(655, 213);
			this.groupBox1.TabIndex = 0;
			this.groupBox1.TabStop = false;
			this.groupBox1.Text = "Log Entry Details";
			// 
			// EntryControl
			// 
			this.EntryControl.Dock = System.Windows.Forms.DockStyle.Fill;
			this.EntryControl.Location = new System.Drawing.Point(3, 16);
			this.EntryControl.Name = "EntryControl";
			this.EntryControl.Size = new System.Drawing.Size(649, 194);
			this.EntryControl.TabIndex = 0;
			// 
			// DetailContainer
			// 
			this.DetailContainer.Dock = System.Windows.Forms.DockStyle.Fill;
			this.DetailContainer.Location = new System.Drawing.Point(0, 0);
			this.DetailContainer.Name = "DetailContainer";
			this.DetailContainer.Orientation = System.Windows.Forms.Orientation.Horizontal;
			// 
			// DetailContainer.Panel1
			// 
			this.DetailContainer.Panel1.Controls.Add(this.EntryList);
			// 
			// DetailContainer.Panel2
			// 
			this.DetailContainer.Panel2.Controls.Add(this.groupBox1);
			this.DetailContainer.Size = new System.Drawing.Size(655, 538);
			this.DetailContainer.SplitterDistance = 317;
			this.DetailContainer.SplitterWidth = 8;
			this.DetailContainer.TabIndex = 1;
			// 
			// EntryList
			// 
			this.EntryList.Dock = System.Windows.Forms.DockStyle.Fill;
			this.EntryList.Location = new System.Drawing.Point(0, 0);
			this.EntryList.Name = "EntryList";
			this.EntryList.Size = new System.Drawing.Size(655, 317);
			this.EntryList.TabIndex = 0;
			this.EntryList.SelectedLogEntryChanged += new System.EventHandler(this.EntryList_SelectedLogEntryChanged);
			// 
			// LogListViewer
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.Controls.Add(this.DetailContainer);
			this.Name = "LogListViewer";
			this.Size = new System.Drawing.Size(655, 538);
			this.groupBox1.ResumeLayout(false);
			this.DetailContainer.Panel1.ResumeLayout(false);
			this.DetailContainer.Panel2.ResumeLayout(false);
			this.DetailContainer.ResumeLayout(false);
			this.ResumeLayout(false);

		}
		#endregion

	
	}
}
