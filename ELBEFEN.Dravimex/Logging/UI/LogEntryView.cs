/*
 * Shows one log entry in read-only text boxes laid out as label and value pairs in a four-column
 * table. Assigning LogEntry copies each field of the entry into its box once, and a null entry
 * clears every box. Message and data text pass through ToDisplayText, which rewrites each line
 * break as the platform newline so the multi-line boxes break lines correctly.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace ELBEFEN.Dravimex.Logging.UI
{
	/// <summary>
	/// Details of one log entry: type, time, category path, subject, message and data. A null entry
	/// leaves every field empty.
	/// </summary>
	public class LogEntryView : System.Windows.Forms.UserControl
	{
		#region Private fields
		/// <summary>
		/// Only the value last assigned; the boxes are filled in the setter, so later changes to
		/// the same entry are not shown until it is assigned again.
		/// </summary>
		private LogEntry _entry;
		#endregion

		#region User controls
		private System.Windows.Forms.TableLayoutPanel DetailsLayout;
		private System.Windows.Forms.Label TypeLabel;
		private System.Windows.Forms.TextBox TypeText;
		private System.Windows.Forms.Label TimeLabel;
		private System.Windows.Forms.TextBox TimeText;
		private System.Windows.Forms.Label CategoryLabel;
		private System.Windows.Forms.TextBox CategoryText;
		private System.Windows.Forms.Label SubjectLabel;
		private System.Windows.Forms.TextBox SubjectText;
		private System.Windows.Forms.Label MessageLabel;
		private System.Windows.Forms.TextBox MessageText;
		private System.Windows.Forms.Label DataLabel;
		private System.Windows.Forms.TextBox DataText;
		#endregion

		#region Constructors and Destructors
		public LogEntryView()
		{
			// The LogEntry setter writes to the text boxes created here.
			InitializeComponent();
		}
		#endregion

		#region Public Properties
		/// <summary>
		/// Kept out of the property grid and out of designer-generated code, so it is set only at
		/// run time.
		/// </summary>
		[Browsable(false)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public LogEntry LogEntry
		{
			get
			{
				return this._entry;
			}
			set
			{
				this._entry = value;
				if (value == null)
				{
					this.TypeText.Text = String.Empty;
					this.TimeText.Text = String.Empty;
					this.CategoryText.Text = String.Empty;
					this.SubjectText.Text = String.Empty;
					this.MessageText.Text = String.Empty;
					this.DataText.Text = String.Empty;
				}
				else
				{
					this.TypeText.Text = LoggingTools.GetTypeName(value.Type);
					// The "G" format is the current culture's short date with long time.
					this.TimeText.Text = value.EventTime.ToString("G");
					this.CategoryText.Text = (value.Category == null) ? String.Empty : value.Category.FullPathName;
					this.SubjectText.Text = value.Subject;
					// A null or empty message shows as an empty box.
					this.MessageText.Text = ToDisplayText(value.Message);
					this.DataText.Text = (value.Data == null) ? String.Empty : ToDisplayText(value.Data.ToString());
				}
			}
		}
		#endregion

		/// <summary>
		/// A multi-line TextBox breaks lines only at CR LF.
		/// </summary>
		private static string ToDisplayText(string value)
		{
			if (String.IsNullOrEmpty(value))
				return String.Empty;
			// CR LF is collapsed first so it is not counted as two breaks: "a\rb\nc\r\nd" becomes
			// "a\nb\nc\nd", then each "\n" becomes Environment.NewLine.
			return value.Replace("\r\n", "\n").Replace('\r', '\n').Replace("\n", Environment.NewLine);
		}

		#region Component Designer generated code
		/// <summary>
		/// The type and time pairs share the first row, and the other value boxes span three
		/// columns. Message and data split the leftover height 65 to 35.
		/// </summary>
		private void InitializeComponent()
		{
			this.DetailsLayout = new System.Windows.Forms.TableLayoutPanel();
			this.TypeLabel = new System.Windows.Forms.Label();
			this.TypeText = new System.Windows.Forms.TextBox();
			this.TimeLabel = new System.Windows.Forms.Label();
			this.TimeText = new System.Windows.Forms.TextBox();
			this.CategoryLabel = new System.Windows.Forms.Label();
			this.CategoryText = new System.Windows.Forms.TextBox();
			this.SubjectLabel = new System.Windows.Forms.Label();
			this.SubjectText = new System.Windows.Forms.TextBox();
			this.MessageLabel = new System.Windows.Forms.Label();
			this.MessageText = new System.Windows.Forms.TextBox();
			this.DataLabel = new System.Windows.Forms.Label();
			this.DataText = new System.Windows.Forms.TextBox();
			this.DetailsLayout.SuspendLayout();
			this.SuspendLayout();
			// 
			// DetailsLayout
			// 
			this.DetailsLayout.ColumnCount = 4;
			this.DetailsLayout.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.AutoSize));
			this.DetailsLayout.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50F));
			this.DetailsLayout.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.AutoSize));
			this.DetailsLayout.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50F));
			this.DetailsLayout.Controls.Add(this.TypeLabel, 0, 0);
			this.DetailsLayout.Controls.Add(this.TypeText, 1, 0);
			this.DetailsLayout.Controls.Add(this.TimeLabel, 2, 0);
			this.DetailsLayout.Controls.Add(this.TimeText, 3, 0);
			this.DetailsLayout.Controls.Add(this.CategoryLabel, 0, 1);
			this.DetailsLayout.Controls.Add(this.CategoryText, 1, 1);
			this.DetailsLayout.Controls.Add(this.SubjectLabel, 0, 2);
			this.DetailsLayout.Controls.Add(this.SubjectText, 1, 2);
			this.DetailsLayout.Controls.Add(this.MessageLabel, 0, 3);
			this.DetailsLayout.Controls.Add(this.MessageText, 1, 3);
			this.DetailsLayout.Controls.Add(this.DataLabel, 0, 4);
			this.DetailsLayout.Controls.Add(this.DataText, 1, 4);
			this.DetailsLayout.SetColumnSpan(this.CategoryText, 3);
			this.DetailsLayout.SetColumnSpan(this.SubjectText, 3);
			this.DetailsLayout.SetColumnSpan(this.MessageText, 3);
			this.DetailsLayout.SetColumnSpan(this.DataText, 3);
			this.DetailsLayout.Dock = System.Windows.Forms.DockStyle.Fill;
			this.DetailsLayout.Location = new System.Drawing.Point(0, 0);
			this.DetailsLayout.Name = "DetailsLayout";
			this.DetailsLayout.RowCount = 5;
			this.DetailsLayout.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.AutoSize));
			this.DetailsLayout.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.AutoSize));
			this.DetailsLayout.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.AutoSize));
			this.DetailsLayout.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 65F));
			this.DetailsLayout.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 35F));
			this.DetailsLayout.Size = new System.Drawing.Size(649, 194);
			this.DetailsLayout.TabIndex = 0;
			// 
			// TypeLabel
			// 
			this.TypeLabel.Anchor = System.Windows.Forms.AnchorStyles.Left;
			this.TypeLabel.AutoSize = true;
			this.TypeLabel.Name = "TypeLabel";
			this.TypeLabel.Text = "Type:";
			// 
			// TypeText
			// 
			this.TypeText.Dock = System.Windows.Forms.DockStyle.Fill;
			this.TypeText.Name = "TypeText";
			this.TypeText.ReadOnly = true;
			this.TypeText.TabIndex = 0;
			// 
			// TimeLabel
			// 
			this.TimeLabel.Anchor = System.Windows.Forms.AnchorStyles.Left;
			this.TimeLabel.AutoSize = true;
			this.TimeLabel.Name = "TimeLabel";
			this.TimeLabel.Text = "Time:";
			// 
			// TimeText
			// 
			this.TimeText.Dock = System.Windows.Forms.DockStyle.Fill;
			this.TimeText.Name = "TimeText";
			this.TimeText.ReadOnly = true;
			this.TimeText.TabIndex = 1;
			// 
			// CategoryLabel
			// 
			this.CategoryLabel.Anchor = System.Windows.Forms.AnchorStyles.Left;
			this.CategoryLabel.AutoSize = true;
			this.CategoryLabel.Name = "CategoryLabel";
			this.CategoryLabel.Text = "Category:";
			// 
			// CategoryText
			// 
			this.CategoryText.Dock = System.Windows.Forms.DockStyle.Fill;
			this.CategoryText.Name = "CategoryText";
			this.CategoryText.ReadOnly = true;
			this.CategoryText.TabIndex = 2;
			// 
			// SubjectLabel
			// 
			this.SubjectLabel.Anchor = System.Windows.Forms.AnchorStyles.Left;
			this.SubjectLabel.AutoSize = true;
			this.SubjectLabel.Name = "SubjectLabel";
			this.SubjectLabel.Text = "Subject:";
			// 
			// SubjectText
			// 
			this.SubjectText.Dock = System.Windows.Forms.DockStyle.Fill;
			this.SubjectText.Name = "SubjectText";
			this.SubjectText.ReadOnly = true;
			this.SubjectText.TabIndex = 3;
			// 
			// MessageLabel
			// 
			this.MessageLabel.AutoSize = true;
			this.MessageLabel.Name = "MessageLabel";
			this.MessageLabel.Text = "Message:";
			// 
			// MessageText
			// 
			this.MessageText.Dock = System.Windows.Forms.DockStyle.Fill;
			this.MessageText.Multiline = true;
			this.MessageText.Name = "MessageText";
			this.MessageText.ReadOnly = true;
			this.MessageText.ScrollBars = System.Windows.Forms.ScrollBars.Both;
			this.MessageText.WordWrap = false;
			this.MessageText.TabIndex = 4;
			// 
			// DataLabel
			// 
			this.DataLabel.AutoSize = true;
			this.DataLabel.Name = "DataLabel";
			this.DataLabel.Text = "Data:";
			// 
			// DataText
			// 
			this.DataText.Dock = System.Windows.Forms.DockStyle.Fill;
			this.DataText.Multiline = true;
			this.DataText.Name = "DataText";
			this.DataText.ReadOnly = true;
			this.DataText.ScrollBars = System.Windows.Forms.ScrollBars.Both;
			this.DataText.WordWrap = false;
			this.DataText.TabIndex = 5;
			// 
			// LogEntryView
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.Controls.Add(this.DetailsLayout);
			this.Name = "LogEntryView";
			this.Size = new System.Drawing.Size(649, 194);
			this.DetailsLayout.ResumeLayout(false);
			this.DetailsLayout.PerformLayout();
			this.ResumeLayout(false);
		}
		#endregion
	}
}
