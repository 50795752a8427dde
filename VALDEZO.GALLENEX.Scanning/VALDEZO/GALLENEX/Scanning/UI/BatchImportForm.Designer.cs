namespace VALDEZO.GALLENEX.Scanning.UI
{
	partial class BatchImportForm
	{
		/// <summary>
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.IContainer components = null;

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		/// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
		protected override void Dispose(bool disposing)
		{
			if (disposing && (components != null))
			{
				components.Dispose();
			}
			base.Dispose(disposing);
		}

		#region Windows Form Designer generated code

		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			this.ImageSourceDirectoryBox = new System.Windows.Forms.TextBox();
			this.BrowseBtn = new System.Windows.Forms.Button();
			this.ImageFolderBrowserDialog = new System.Windows.Forms.FolderBrowserDialog();
			this.ImportSubFoldersBox = new System.Windows.Forms.CheckBox();
			this.ImportBtn = new System.Windows.Forms.Button();
			this.ProgressBar = new System.Windows.Forms.ProgressBar();
			this.ProcessingStatusLabel = new System.Windows.Forms.Label();
			this.MainPanel = new System.Windows.Forms.TableLayoutPanel();
			this.label2 = new System.Windows.Forms.Label();
			this.StartPanel = new System.Windows.Forms.TableLayoutPanel();
			this.BatchTypeBox = new System.Windows.Forms.ComboBox();
			this.flowLayoutPanel1 = new System.Windows.Forms.FlowLayoutPanel();
			this.ImportFolderOption = new System.Windows.Forms.RadioButton();
			this.ImportPDFBox = new System.Windows.Forms.CheckBox();
			this.ImportZipsBox = new System.Windows.Forms.CheckBox();
			this.ImportSingleFileOption = new System.Windows.Forms.RadioButton();
			this.SingleFileBox = new System.Windows.Forms.TextBox();
			this.BrowseSingleFileBtn = new System.Windows.Forms.Button();
			this.SingleFileSelectionDialog = new System.Windows.Forms.OpenFileDialog();
			this.MainPanel.SuspendLayout();
			this.StartPanel.SuspendLayout();
			this.flowLayoutPanel1.SuspendLayout();
			this.SuspendLayout();
			// 
			// ImageSourceDirectoryBox
			// 
			this.ImageSourceDirectoryBox.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right)));
			this.ImageSourceDirectoryBox.Location = new System.Drawing.Point(25, 79);
			this.ImageSourceDirectoryBox.Margin = new System.Windows.Forms.Padding(25, 3, 3, 3);
			this.ImageSourceDirectoryBox.Name = "ImageSourceDirectoryBox";
			this.ImageSourceDirectoryBox.Size = new System.Drawing.Size(495, 22);
			this.ImageSourceDirectoryBox.TabIndex = 3;
			// 
			// BrowseBtn
			// 
			this.BrowseBtn.Anchor = System.Windows.Forms.AnchorStyles.Left;
			this.BrowseBtn.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
			this.BrowseBtn.Location = new System.Drawing.Point(526, 79);
			this.BrowseBtn.Name = "BrowseBtn";
			this.BrowseBtn.Size = new System.Drawing.Size(83, 23);
			this.BrowseBtn.TabIndex = 4;
			this.BrowseBtn.Text = "Browse...";
			this.BrowseBtn.UseVisualStyleBackColor = true;
			this.BrowseBtn.Click += new System.EventHandler(this.BrowseBtn_Click);
			// 
			// ImageFolderBrowserDialog
			// 
			this.ImageFolderBrowserDialog.Description = "Select the Location of the Image Files";
			// 
			// ImportSubFoldersBox
			// 
			this.ImportSubFoldersBox.AutoSize = true;
			this.ImportSubFoldersBox.Location = new System.Drawing.Point(25, 3);
			this.ImportSubFoldersBox.Margin = new System.Windows.Forms.Padding(25, 3, 3, 3);
			this.ImportSubFoldersBox.Name = "ImportSubFoldersBox";
			this.ImportSubFoldersBox.Size = new System.Drawing.Size(152, 18);
			this.ImportSubFoldersBox.TabIndex = 0;
			this.ImportSubFoldersBox.Text = "Include Sub-Directories";
			this.ImportSubFoldersBox.UseVisualStyleBackColor = true;
			// 
			// ImportBtn
			// 
			this.ImportBtn.Anchor = System.Windows.Forms.AnchorStyles.None;
			this.ImportBtn.AutoSize = true;
			this.ImportBtn.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
			this.ImportBtn.Location = new System.Drawing.Point(255, 3);
			this.ImportBtn.Name = "ImportBtn";
			this.ImportBtn.Size = new System.Drawing.Size(85, 24);
			this.ImportBtn.TabIndex = 0;
			this.ImportBtn.Text = "Start Import";
			this.ImportBtn.UseVisualStyleBackColor = true;
			this.ImportBtn.Click += new System.EventHandler(this.ImportBtn_Click);
			// 
			// ProgressBar
			// 
			this.ProgressBar.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
			| System.Windows.Forms.AnchorStyles.Left) 
			| System.Windows.Forms.AnchorStyles.Right)));
			this.MainPanel.SetColumnSpan(this.ProgressBar, 2);
			this.ProgressBar.Location = new System.Drawing.Point(3, 267);
			this.ProgressBar.MarqueeAnimationSpeed = 50;
			this.ProgressBar.Name = "ProgressBar";
			this.ProgressBar.Size = new System.Drawing.Size(606, 14);
			this.ProgressBar.TabIndex = 11;
			this.ProgressBar.Visible = false;
			// 
			// ProcessingStatusLabel
			// 
			this.ProcessingStatusLabel.AutoSize = true;
			this.MainPanel.SetColumnSpan(this.ProcessingStatusLabel, 2);
			this.ProcessingStatusLabel.Location = new System.Drawing.Point(3, 245);
			this.ProcessingStatusLabel.Margin = new System.Windows.Forms.Padding(3, 8, 3, 5);
			this.ProcessingStatusLabel.Name = "ProcessingStatusLabel";
			this.ProcessingStatusLabel.Size = new System.Drawing.Size(68, 14);
			this.ProcessingStatusLabel.TabIndex = 10;
			this.ProcessingStatusLabel.Text = "Proc status";
			this.ProcessingStatusLabel.Visible = false;
			// 
			// MainPanel
			// 
			this.MainPanel.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
			| System.Windows.Forms.AnchorStyles.Right)));
			this.MainPanel.AutoSize = true;
			this.MainPanel.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
			this.MainPanel.ColumnCount = 2;
			this.MainPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
			this.MainPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
			this.MainPanel.Controls.Add(this.label2, 0, 0);
			this.MainPanel.Controls.Add(this.ProgressBar, 0, 9);
			this.MainPanel.Controls.Add(this.ProcessingStatusLabel, 0, 8);
			this.MainPanel.Controls.Add(this.ImageSourceDirectoryBox, 0, 3);
			this.MainPanel.Controls.Add(this.BrowseBtn, 1, 3);
			this.MainPanel.Controls.Add(this.StartPanel, 0, 7);
			this.MainPanel.Controls.Add(this.BatchTypeBox, 0, 1);
			this.MainPanel.Controls.Add(this.flowLayoutPanel1, 0, 4);
			this.MainPanel.Controls.Add(this.ImportFolderOption, 0, 2);
			this.MainPanel.Controls.Add(this.ImportSingleFileOption, 0, 5);
			this.MainPanel.Controls.Add(this.SingleFileBox, 0, 6);
			this.MainPanel.Controls.Add(this.BrowseSingleFileBtn, 1, 6);
			this.MainPanel.Location = new System.Drawing.Point(12, 12);
			this.MainPanel.Name = "MainPanel";
			this.MainPanel.RowCount = 10;
			this.MainPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
			this.MainPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
			this.MainPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
			this.MainPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
			this.MainPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
			this.MainPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
			this.MainPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
			this.MainPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
			this.MainPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
			this.MainPanel.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20F));
			this.MainPanel.Size = new System.Drawing.Size(612, 284);
			this.MainPanel.TabIndex = 0;
			this.MainPanel.Layout += new System.Windows.Forms.LayoutEventHandler(this.MainPanel_Layout);
			// 
			// label2
			// 
			this.label2.Anchor = System.Windows.Forms.AnchorStyles.Left;
			this.label2.AutoSize = true;
			this.label2.Location = new System.Drawing.Point(3, 5);
			this.label2.Margin = new System.Windows.Forms.Padding(3, 5, 3, 5);
			this.label2.Name = "label2";
			this.label2.Size = new System.Drawing.Size(223, 14);
			this.label2.TabIndex = 0;
			this.label2.Text = "What type of batch should be created:";
			// 
			// StartPanel
			// 
			this.StartPanel.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
			| System.Windows.Forms.AnchorStyles.Left) 
			| System.Windows.Forms.AnchorStyles.Right)));
			this.StartPanel.AutoSize = true;
			this.StartPanel.ColumnCount = 1;
			this.MainPanel.SetColumnSpan(this.StartPanel, 2);
			this.StartPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
			this.StartPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 20F));
			this.StartPanel.Controls.Add(this.ImportBtn, 0, 0);
			this.StartPanel.Location = new System.Drawing.Point(8, 199);
			this.StartPanel.Margin = new System.Windows.Forms.Padding(8, 12, 8, 8);
			this.StartPanel.Name = "StartPanel";
			this.StartPanel.RowCount = 1;
			this.StartPanel.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
			this.StartPanel.Size = new System.Drawing.Size(596, 30);
			this.StartPanel.TabIndex = 9;
			// 
			// BatchTypeBox
			// 
			this.BatchTypeBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
			this.BatchTypeBox.FormattingEnabled = true;
			this.BatchTypeBox.Location = new System.Drawing.Point(25, 27);
			this.BatchTypeBox.Margin = new System.Windows.Forms.Padding(25, 3, 3, 3);
			this.BatchTypeBox.Name = "BatchTypeBox";
			this.BatchTypeBox.Size = new System.Drawing.Size(256, 22);
			this.BatchTypeBox.TabIndex = 1;
			// 
			// flowLayoutPanel1
			// 
			this.flowLayoutPanel1.AutoSize = true;
			this.flowLayoutPanel1.Controls.Add(this.ImportSubFoldersBox);
			this.flowLayoutPanel1.Controls.Add(this.ImportPDFBox);
			this.flowLayoutPanel1.Controls.Add(this.ImportZipsBox);
			this.flowLayoutPanel1.Location = new System.Drawing.Point(0, 105);
			this.flowLayoutPanel1.Margin = new System.Windows.Forms.Padding(0);
			this.flowLayoutPanel1.Name = "flowLayoutPanel1";
			this.flowLayoutPanel1.Size = new System.Drawing.Size(478, 24);
			this.flowLayoutPanel1.TabIndex = 5;
			// 
			// ImportFolderOption
			// 
			this.ImportFolderOption.AutoSize = true;
			this.ImportFolderOption.Checked = true;
			this.ImportFolderOption.Location = new System.Drawing.Point(3, 55);
			this.ImportFolderOption.Name = "ImportFolderOption";
			this.ImportFolderOption.Size = new System.Drawing.Size(311, 18);
			this.ImportFolderOption.TabIndex = 2;
			this.ImportFolderOption.TabStop = true;
			this.ImportFolderOption.Text = "Import multiple image files from the following folder:";
			this.ImportFolderOption.UseVisualStyleBackColor = true;
			this.ImportFolderOption.CheckedChanged += new System.EventHandler(this.ImportFolderOption_CheckedChanged);
			// 
			// ImportPDFBox
			// 
			this.ImportPDFBox.AutoSize = true;
			this.ImportPDFBox.Location = new System.Drawing.Point(190, 3);
			this.ImportPDFBox.Margin = new System.Windows.Forms.Padding(10, 3, 3, 3);
			this.ImportPDFBox.Name = "ImportPDFBox";
			this.ImportPDFBox.Size = new System.Drawing.Size(114, 18);
			this.ImportPDFBox.TabIndex = 1;
			this.ImportPDFBox.Text = "Import PDF Files";
			this.ImportPDFBox.UseVisualStyleBackColor = true;
			// 
			// ImportZipsBox
			// 
			this.ImportZipsBox.AutoSize = true;
			this.ImportZipsBox.Location = new System.Drawing.Point(317, 3);
			this.ImportZipsBox.Margin = new System.Windows.Forms.Padding(10, 3, 3, 3);
			this.ImportZipsBox.Name = "ImportZipsBox";
			this.ImportZipsBox.Size = new System.Drawing.Size(158, 18);
			this.ImportZipsBox.TabIndex = 2;
			this.ImportZipsBox.Text = "Import Zip File Contents";
			this.ImportZipsBox.UseVisualStyleBackColor = true;
			// 
			// ImportSingleFileOption
			// 
			this.ImportSingleFileOption.AutoSize = true;
			this.ImportSingleFileOption.Location = new System.Drawing.Point(3, 137);
			this.ImportSingleFileOption.Margin = new System.Windows.Forms.Padding(3, 8, 3, 3);
			this.ImportSingleFileOption.Name = "ImportSingleFileOption";
			this.ImportSingleFileOption.Size = new System.Drawing.Size(352, 18);
			this.ImportSingleFileOption.TabIndex = 6;
			this.ImportSingleFileOption.Text = "Import the contents of a single file as a batch (PDF or ZIP):";
			this.ImportSingleFileOption.UseVisualStyleBackColor = true;
			this.ImportSingleFileOption.CheckedChanged += new System.EventHandler(this.ImportSingleFileOption_CheckedChanged);
			// 
			// SingleFileBox
			// 
			this.SingleFileBox.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right)));
			this.SingleFileBox.Location = new System.Drawing.Point(25, 161);
			this.SingleFileBox.Margin = new System.Windows.Forms.Padding(25, 3, 3, 3);
			this.SingleFileBox.Name = "SingleFileBox";
			this.SingleFileBox.Size = new System.Drawing.Size(495, 22);
			this.SingleFileBox.TabIndex = 7;
			// 
			// BrowseSingleFileBtn
			// 
			this.BrowseSingleFileBtn.Anchor = System.Windows.Forms.AnchorStyles.Left;
			this.BrowseSingleFileBtn.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
			this.BrowseSingleFileBtn.Location = new System.Drawing.Point(526, 161);
			this.BrowseSingleFileBtn.Name = "BrowseSingleFileBtn";
			this.BrowseSingleFileBtn.Size = new System.Drawing.Size(83, 23);
			this.BrowseSingleFileBtn.TabIndex = 8;
			this.BrowseSingleFileBtn.Text = "Browse...";
			this.BrowseSingleFileBtn.UseVisualStyleBackColor = true;
			this.BrowseSingleFileBtn.Click += new System.EventHandler(this.BrowseSingleFileBtn_Click);
			// 
			// SingleFileSelectionDialog
			// 
			this.SingleFileSelectionDialog.Filter = "PDF and Zip Files|*.pdf;*.zip|All Files|*.*";
			this.SingleFileSelectionDialog.Title = "Select a single PDF or Zip file for import";
			// 
			// BatchImportForm
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(7F, 14F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.ClientSize = new System.Drawing.Size(636, 305);
			this.Controls.Add(this.MainPanel);
			this.Font = new System.Drawing.Font("Tahoma", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.KeyPreview = true;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Name = "BatchImportForm";
			this.ShowInTaskbar = false;
			this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
			this.Text = "Batch Import Utility";
			this.MainPanel.ResumeLayout(false);
			this.MainPanel.PerformLayout();
			this.StartPanel.ResumeLayout(false);
			this.StartPanel.PerformLayout();
			this.flowLayoutPanel1.ResumeLayout(false);
			this.flowLayoutPanel1.PerformLayout();
			this.ResumeLayout(false);
			this.PerformLayout();

		}

		#endregion

		private System.Windows.Forms.TextBox ImageSourceDirectoryBox;
		private System.Windows.Forms.Button BrowseBtn;
		private System.Windows.Forms.FolderBrowserDialog ImageFolderBrowserDialog;
		private System.Windows.Forms.CheckBox ImportSubFoldersBox;
		private System.Windows.Forms.Button ImportBtn;
		private System.Windows.Forms.ProgressBar ProgressBar;
		private System.Windows.Forms.Label ProcessingStatusLabel;
		private System.Windows.Forms.TableLayoutPanel MainPanel;
		private System.Windows.Forms.TableLayoutPanel StartPanel;
		private System.Windows.Forms.Label label2;
		private System.Windows.Forms.ComboBox BatchTypeBox;
		private System.Windows.Forms.FlowLayoutPanel flowLayoutPanel1;
		private System.Windows.Forms.CheckBox ImportPDFBox;
		private System.Windows.Forms.CheckBox ImportZipsBox;
		private System.Windows.Forms.RadioButton ImportFolderOption;
		private System.Windows.Forms.RadioButton ImportSingleFileOption;
		private System.Windows.Forms.TextBox SingleFileBox;
		private System.Windows.Forms.Button BrowseSingleFileBtn;
		private System.Windows.Forms.OpenFileDialog SingleFileSelectionDialog;
	}
}
