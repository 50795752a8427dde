/*
 * Places a LogTreeView beside a LogListViewer and feeds the list with the entries of whichever
 * tree node is selected. The log methods and properties pass straight through to the tree, and the
 * tree's SelectedEntriesChanged event is what links the two panes. While the entries are handed
 * over, the owning form shows a wait cursor. The finally block sets it back to the default cursor
 * even if the assignment throws.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace ELBEFEN.Dravimex.Logging.UI
{
	public class LogViewer : System.Windows.Forms.UserControl
	{
		#region User controls
		private System.ComponentModel.IContainer components;
		private System.Windows.Forms.SplitContainer MainContainer;
		private LogTreeView LogTreeView;
		private LogListViewer LogListView;
		#endregion

		#region Constructors and Destructors
		public LogViewer()
		{
			// This call is required by the Windows.Forms Designer.
			InitializeComponent();
		}
		#endregion

		#region Public Properties
		public LogInfo[] Logs
		{
			get
			{
				return this.LogTreeView.Logs;
			}
			set
			{
				this.LogTreeView.Logs = value;
			}
		}


		public void RefreshLogs()
		{
			this.LogTreeView.RefreshLogs();
		}

		public void ClearAllLogs()
		{
			this.LogTreeView.ClearAllLogs();
		}

		public void AddLog(LogInfo log)
		{
			this.LogTreeView.AddLog(log);
		}

		public void AddLog(LogInfo log, bool backgroundLoad)
		{
			this.LogTreeView.AddLog(log, backgroundLoad);
		}
		#endregion

		#region Private event handler

		private void LogTreeView_SelectedEntriesChanged(object sender, EventArgs e)
		{
			Form parentForm = this.FindForm();
			if (parentForm != null)
			{
				parentForm.Cursor = Cursors.WaitCursor;
			}
			try
			{
				// SelectedEntries may be null, which the list turns into an empty collection; for
				// a log node, reading the property can start loading the log.
				this.LogListView.LogEntries = this.LogTreeView.SelectedEntries;
			}
			finally
			{
				if (parentForm != null)
				{
					parentForm.Cursor = Cursors.Default;
				}
			}
		}
		#endregion

		#region Public Properties
		[Browsable(false)]	
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public int TreeSplitterDistance
		{
			get
			{
				// Width in pixels of the tree panel; the designer starts it at 220.
				return this.MainContainer.SplitterDistance;
			}
			set
			{
				this.MainContainer.SplitterDistance = value;
			}
		}

		[Browsable(false)]	
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public int LogListViewSplitterDistance
		{
			get
			{
				return this.LogListView.SplitterDistance;
			}
			set
			{
				this.LogListView.SplitterDistance = value;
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
			this.MainContainer = new System.Windows.Forms.SplitContainer();
			this.LogTreeView = new ELBEFEN.Dravimex.Logging.UI.LogTreeView();
			this.LogListView = new ELBEFEN.Dravimex.Logging.UI.LogListViewer();
			this.MainContainer.Panel1.SuspendLayout();
			this.MainContainer.Panel2.SuspendLayout();
			this.MainContainer.SuspendLayout();
			this.SuspendLayout();
			// 
			// MainContainer
			// 
			this.MainContainer.Dock = System.Windows.Forms.DockStyle.Fill;
			this.MainContainer.Location = new System.Drawing.Point(0, 0);
			this.MainContainer.Name = "MainContainer";
			// 
			// MainContainer.Panel1
			// 
			this.MainContainer.Panel1.Controls.Add(this.LogTreeView);
			// 
			// MainContainer.Panel2
			// 
			this.MainContainer.Panel2.Controls.Add(this.LogListView);
			this.MainContainer.Size = new System.Drawing.Size(818, 561);
			this.MainContainer.SplitterDistance = 220;
			this.MainContainer.TabIndex = 2;
			// 
			// LogTreeView
			// 
			this.LogTreeView.Dock = System.Windows.Forms.DockStyle.Fill;
			this.LogTreeView.Location = new System.Drawing.Point(0, 0);
			this.LogTreeView.Name = "LogTreeView";
			this.LogTreeView.Size = new System.Drawing.Size(220, 561);
			this.LogTreeView.TabIndex = 0;
			this.LogTreeView.SelectedEntriesChanged += new System.EventHandler(this.LogTreeView_SelectedEntriesChanged);
			// 
			// LogListView
			// 
			this.LogListView.Dock = System.Windows.Forms.DockStyle.Fill;
			this.LogListView.Location = new System.Drawing.Point(0, 0);
			this.LogListView.Name = "LogListView";
			this.LogListView.Size = new System.Drawing.Size(594, 561);
			this.LogListView.TabIndex = 0;
			// 
			// LogViewer
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.Controls.Add(this.MainContainer);
			this.Name = "LogViewer";
			this.Size = new System.Drawing.Size(818, 561);
			this.MainContainer.Panel1.ResumeLayout(false);
			this.MainContainer.Panel2.ResumeLayout(false);
			this.MainContainer.ResumeLayout(false);
			this.ResumeLayout(false);
		}
		#endregion
	}
}
