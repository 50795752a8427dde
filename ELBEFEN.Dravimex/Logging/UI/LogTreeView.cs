/*
 * Shows logs as a tree whose top nodes are logs and whose children are categories, with every node
 * holding the entries found at or below it. A log's entries are read lazily: a LogNode starts with
 * a placeholder child and starts its LogEntryProvider only when the node is expanded or its
 * LogEntries are asked for. Provider events copy new entries, under the provider's lock, into the
 * node and down the entry's category path, creating category nodes on first use, and then signal
 * each node's collection. Selecting a node raises SelectedEntriesChanged, and SelectedEntries
 * hands out that node's collection. Logs may be added through the thread pool: the node is built
 * there and attached on the UI thread.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace ELBEFEN.Dravimex.Logging.UI
{
	[DefaultEvent("SelectedEntriesChanged")]
	public class LogTreeView : System.Windows.Forms.UserControl
	{
		private delegate void AddLogNodeHandler(LogNode node);
		#region Private Types

		class LogCategoryNode : TreeNode
		{
			#region Internal fields
			private LogTreeView _parent;
			private LogEntryCollection _entries;
			#endregion

			#region Constructors
			public LogCategoryNode(LogTreeView parent)
			{
				this._parent = parent;
				this._entries = new LogEntryCollection();
				this.ImageKey = "log_cat";
				this.SelectedImageKey = "log_cat";
			}

			public LogCategoryNode(LogTreeView parent, String text) : this(parent)
			{
				this.Text = text;
			}
			#endregion

			#region Internal properties
			public LogTreeView Parent
			{
				get
				{
					return this._parent;
				}
			}
			#endregion

			#region Content Management
			protected internal virtual void Refresh()
			{
				// Only collections that held entries are cleared and signaled; category child
				// nodes stay in the tree and are refilled as entries are read again.
				if (this._entries.Count > 0)
				{
					this._entries.Clear();
					this._entries.SignalChanges();
				}
				foreach (TreeNode node in this.Nodes)
				{
					if (!(node is DummyNode))
					{
						((LogCategoryNode)node).Refresh();
					}
				}
			}

			public void AddLogEntry(LogEntry entry)
			{
				this.AddLogEntry(entry, entry.Category.GetCategoryPath(), 0);
			}

			/// <summary>
			/// Adds the entry to this node and then to the child for categories[categoryIndex],
			/// going one level deeper per array element. For a path of two categories A and B, the
			/// entry lands in this node, in A and in B; at B the index equals the length, so the
			/// recursion stops.
			/// </summary>
			private void AddLogEntry(LogEntry entry, Category[] categories, int categoryIndex)
			{
				Category category = null;
				if (categoryIndex < categories.Length)
				{
					category = categories[categoryIndex];
				}

				this._entries.Add(entry);

				if (category != null)
				{
					LogCategoryNode categoryNode = null;
					foreach (TreeNode node in this.Nodes)
					{
						LogCategoryNode item = (node as LogCategoryNode);
						if (item != null)
						{
							// Names match without regard to case, so "Net" and "NET" share one
							// node.
							if (String.Equals(item.Text, category.Name, StringComparison.OrdinalIgnoreCase))
							{
								categoryNode = item;
								break;
							}
						}
					}
					if (categoryNode == null)
					{
						categoryNode = new LogCategoryNode(this._parent, category.Name);
						this.Nodes.Add(categoryNode);
						// Once a real child exists, the loading placeholder at index 0 is dropped.
						if (this.Nodes[0] is DummyNode)
						{
							this.Nodes.RemoveAt(0);
						}
					}
					categoryNode.AddLogEntry(entry, categories, categoryIndex + 1);
				}
			}
			#endregion

			#region Entry Accessors

			public virtual LogEntryCollection LogEntries
			{
				get
				{
					return _entries;
				}
			}

			protected void SignalChanges()
			{
				// The placeholder is removed first because the loop below casts every child to
				// LogCategoryNode, which a DummyNode is not.
				if (this.Nodes.Count > 0 && this.Nodes[0] is DummyNode)
				{
					this.Nodes.RemoveAt(0);
				}
				this._entries.SignalChanges();
				foreach (LogCategoryNode node in this.Nodes)
				{
					node.SignalChanges();
				}
			}
			#endregion
		}

		class LogNode : LogCategoryNode
		{


			#region Constructors
			public LogNode(LogTreeView parent, LogInfo log) : this(parent, new LogEntryProvider(log, parent))
			{
			}

			/// <summary>
			/// The provider is built in the public constructor's chain so that the base constructor
			/// can take the log name as the node text.
			/// </summary>
			private LogNode(LogTreeView parent, LogEntryProvider provider) : base(parent, provider.LogInfo.LogName)
			{
				this._log = provider.LogInfo;
				this._provider = provider;
				
				this.ImageKey = "log";
				this.SelectedImageKey = "log";
				this._provider.NewEntriesRead += new EventHandler(_provider_NewEntriesRead);
				this._provider.ReadingFinished += new EventHandler(_provider_ReadingFinished);
				// The placeholder gives the node an expand button before any entry has been read,
				// so expanding it can start the reading.
				this.Nodes.Add(new DummyNode());
			}
			#endregion

			protected internal override void Refresh()
			{
				// The old provider is detached and replaced, and the copy count reset, before the
				// collections are cleared. Reading restarts only if it had started before, so logs
				// never opened stay unread.
				bool hadStartedReFetching = this._provider.ReadingStarted;
				this._provider.NewEntriesRead -= new EventHandler(_provider_NewEntriesRead);
				this._provider.ReadingFinished -= new EventHandler(_provider_ReadingFinished);
				this._provider = new LogEntryProvider(this._log, this.Parent);
				this._itemsRead = 0;
				this._provider.NewEntriesRead += new EventHandler(_provider_NewEntriesRead);
				this._provider.ReadingFinished += new EventHandler(_provider_ReadingFinished);

				base.Refresh();
				if (hadStartedReFetching)
				{
					this.InitLogReading();
				}
			}

			#region Event handlers

			private void _provider_NewEntriesRead(object sender, EventArgs e)
			{
				using (this._provider.Lock())
				{
					// _itemsRead counts the entries already copied from the provider's list; with
					// 5 copied and 8 present, entries 5 to 7 are added and the count becomes 8.
					for (int i = this._itemsRead; i < this._provider.LogEntries.Count; i++)
					{
						this.AddLogEntry(this._provider.LogEntries[i]);
						this._itemsRead++;
					}
				}
				this.SignalChanges();
			}

			private void _provider_ReadingFinished(object sender, EventArgs e)
			{
				// Copies whatever arrived last, then empties the provider's list; the tree's
				// collections keep the entries already added to them.
				this._provider_NewEntriesRead(sender, e);
				using (this._provider.Lock())
				{
					this._provider.LogEntries.Clear();
				}
			}
			#endregion

			#region Private fields
			private LogEntryProvider _provider;
			private LogInfo _log;
			private int _itemsRead;
			#endregion

			#region Public properties

			public LogInfo LogInfo
			{
				get
				{
					return _log;
				}
			}

			internal void InitLogReading()
			{
				// BeginRead is called only while the provider reports ReadingStarted as false.
				if (!this._provider.ReadingStarted)
				{
					this._provider.BeginRead();
				}
			}

			public override LogEntryCollection LogEntries
			{
				get
				{
					// Asking for a log node's entries, as SelectedEntries does after a selection,
					// starts reading if it has not started yet.
					this.InitLogReading();
					return base.LogEntries;
				}
			}
			#endregion
		}

		class DummyNode : TreeNode
		{
			public DummyNode()
				: base("Loading log entries...")
			{

			}
		}
		#endregion

		#region User controls
		private System.ComponentModel.IContainer components;
		private System.Windows.Forms.TreeView LogTree;
		private System.Windows.Forms.ImageList Iml;
		#endregion

		#region Public Events
		[Category("Behavior")]
		public event EventHandler SelectedEntriesChanged;
		#endregion

		#region Constructors and Destructors
		public LogTreeView()
		{
			// This call is required by the Windows.Forms Designer.
			InitializeComponent();
		}
		#endregion

		#region Public Properties
		[Browsable(false)]	
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public LogInfo[] Logs
		{
			get
			{
				List<LogInfo> logs = new List<LogInfo>(this.LogTree.Nodes.Count);
				foreach (TreeNode node in this.LogTree.Nodes)
				{
					LogNode logNode = (node as LogNode);
					if (node is LogNode)
					{
						logs.Add(logNode.LogInfo);
					}
				}
				return logs.ToArray();
			}
			set
			{
				// BeginUpdate is paired with EndUpdate in finally, so drawing resumes even if
				// building a LogNode throws.
				this.LogTree.BeginUpdate();
				try
				{
					this.LogTree.Nodes.Clear();
					if (value != null)
					{
						foreach (LogInfo log in value)
						{
							LogNode logNode = new LogNode(this, log);
							this.LogTree.Nodes.Add(logNode);
						}
					}
				}
				finally
				{
					this.LogTree.EndUpdate();
				}
				// Selecting the first log raises AfterSelect, which reports the selection through
				// SelectedEntriesChanged.
				if (this.LogTree.Nodes.Count > 0 && this.LogTree.SelectedNode == null)
				{
					this.LogTree.SelectedNode = this.LogTree.Nodes[0];
				}
			}
		}

		public void RefreshLogs()
		{
			this.LogTree.BeginUpdate();
			try
			{
				foreach (TreeNode node in this.LogTree.Nodes)
				{
					LogNode logNode = (node as LogNode);
					if (node is LogNode)
					{
						logNode.Refresh();
					}
				}
			}
			finally
			{
				this.LogTree.EndUpdate();
			}
		}

		public void ClearAllLogs()
		{
			this.Logs = null;
		}

		public void AddLog(LogInfo log)
		{
			this.AddLog(log, true);
		}

		public void AddLog(LogInfo log, bool backgroundLoad)
		{
			// BeginInvoke needs a window handle, so without one the node is built and added on the
			// calling thread.
			if (backgroundLoad && this.IsHandleCreated)
			{
				ThreadPool.QueueUserWorkItem(this.AddLogBackground, log);
			}
			else
			{
				AddLogNode(new LogNode(this, log));
			}
		}

		private void AddLogBackground(Object state)
		{
			try
			{
				LogInfo log = (LogInfo)state;
				LogNode node;
				try
				{
					node = new LogNode(this, log);
				}
				catch
				{
					// Built again on the UI thread so a failure is reported to the application there.
					this.BeginInvoke((MethodInvoker)delegate { this.AddLog(log, false); });
					return;
				}
				// The node is attached on the UI thread that owns the tree.
				this.BeginInvoke(new AddLogNodeHandler(AddLogNode), node);
			}
			catch{}
		}

		private void AddLogNode(LogNode node)
		{
			this.LogTree.Nodes.Add(node);
		}
		#endregion

		#region Accessors

		public LogEntryCollection SelectedEntries
		{
			get
			{
				LogCategoryNode selectedNode = (LogTree.SelectedNode as LogCategoryNode);
				// Null when nothing is selected or when the selected node is a loading
				// placeholder.
				if (selectedNode == null) return null;
				return selectedNode.LogEntries;
			}
		}
		#endregion

		#region Private event handler

		private void LogTree_AfterSelect(object sender, TreeViewEventArgs e)
		{
			this.OnSelectedEntriesChanged(EventArgs.Empty);
		}

		#endregion

		#region Protected Event Dispatchers
		protected virtual void OnSelectedEntriesChanged(EventArgs e)
		{
			if (this.SelectedEntriesChanged != null)
			{
				this.SelectedEntriesChanged(this,e);
			}
		}
		#endregion

		#region Event handling
		private void LogTree_BeforeExpand(object sender, TreeViewCancelEventArgs e)
		{
			// Only log nodes read entries; category nodes are filled by their log.
			LogNode node = (e.Node as LogNode);
			if (e.Node is LogNode)
			{
				node.InitLogReading();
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
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(LogTreeView));
			this.LogTree = new System.Windows.Forms.TreeView();
			this.Iml = new System.Windows.Forms.ImageList(this.components);
			this.SuspendLayout();
			// 
			// LogTree
			// 
			this.LogTree.Dock = System.Windows.Forms.DockStyle.Fill;
			this.LogTree.HideSelection = false;
			this.LogTree.ImageIndex = 0;
			this.LogTree.ImageList = this.Iml;
			this.LogTree.Location = new System.Drawing.Point(0, 0);
			this.LogTree.Name = "LogTree";
			this.LogTree.SelectedImageIndex = 0;
			this.LogTree.Size = new System.Drawing.Size(253, 502);
			this.LogTree.TabIndex = 1;
			this.LogTree.BeforeExpand += new System.Windows.Forms.TreeViewCancelEventHandler(this.LogTree_BeforeExpand);
			this.LogTree.AfterSelect += new System.Windows.Forms.TreeViewEventHandler(this.LogTree_AfterSelect);
			// 
			// Iml
			// 
			this.Iml.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("Iml.ImageStream")));
			this.Iml.TransparentColor = System.Drawing.Color.Transparent;
			this.Iml.Images.SetKeyName(0, "log");
			this.Iml.Images.SetKeyName(1, "log_cat");
			// 
			// LogTreeView
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.Controls.Add(this.LogTree);
			this.Name = "LogTreeView";
			this.Size = new System.Drawing.Size(253, 502);
			this.ResumeLayout(false);

		}
		#endregion
	}
}
