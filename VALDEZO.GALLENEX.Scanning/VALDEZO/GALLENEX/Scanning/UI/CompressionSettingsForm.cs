/*
 * A fixed dialog for two JPEG conversion options and a compression level, which the caller sets
 * before showing and reads back after the OK or Cancel button closes it. The level is stored
 * inverted in the track bar, and the track bar with its Low and High labels is enabled only while
 * at least one of the two conversion boxes is checked; every setter and checkbox change re-applies
 * that rule.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace VALDEZO.GALLENEX.Scanning.UI
{
	public class CompressionSettingsForm : Form
	{
		private System.ComponentModel.IContainer components;
		private System.Windows.Forms.Label label3;
		private System.Windows.Forms.TrackBar CompressionTrackBar;
		private System.Windows.Forms.CheckBox ConvertScannedToJPEGBox;
		private System.Windows.Forms.Button CancelBtn;
		private System.Windows.Forms.Button OKBtn;
		private System.Windows.Forms.Label LowCompSetLabel;
		private System.Windows.Forms.Label HighCompSetLabel;
		private System.Windows.Forms.CheckBox ConvertImportedToJPEGBox;

		public CompressionSettingsForm()
		{
			InitializeComponent();
			// Must follow InitializeComponent because it writes to the track bar; 35 puts the
			// slider at 65.
			JpegCompressionLevel = 35;
			
			SetUIState();
		}
		
		private void ShowError(Exception ex)
		{
			// Failures while showing the message box itself are swallowed, so reporting an error
			// never throws.
			try
			{
				MessageBox.Show (this, ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
			}
			catch
			{
			}
		}

		[Browsable(false)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public bool ConvertScannedToJpeg
		{
			get
			{
				return ConvertScannedToJPEGBox.Checked;
			}
			
			set
			{
				ConvertScannedToJPEGBox.Checked = value;
				SetUIState();
			}
		}
		
		[Browsable(false)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public bool ConvertImportedToJpeg
		{
			get
			{
				return ConvertImportedToJPEGBox.Checked;
			}
			
			set
			{
				ConvertImportedToJPEGBox.Checked = value;
				SetUIState();
			}
		}
		
		[Browsable(false)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public int JpegCompressionLevel
		{
			get
			{
				// The slider position is inverted: a slider value of 80 reads back as level 20.
				return 100 - CompressionTrackBar.Value;
			}
			
			set
			{
				// Bounds match the track bar's 0 to 100 range, so an invalid level is rejected
				// with this property's name before reaching the slider.
				if (value < 0 || value > 100)
					throw new ArgumentOutOfRangeException("JpegCompressionLevel");
				CompressionTrackBar.Value = 100 - value;
			}
		}
		
		private void SetUIState()
		{
			CompressionTrackBar.Enabled = ConvertScannedToJpeg || ConvertImportedToJpeg;
			LowCompSetLabel.Enabled = CompressionTrackBar.Enabled;
			HighCompSetLabel.Enabled = CompressionTrackBar.Enabled;
		}

		/// <summary>
		/// Shared by both conversion checkboxes.
		/// </summary>
		private void ConvertToJPEGBox_CheckedChanged(object sender, System.EventArgs e)
		{
			SetUIState();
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

		#region Windows Form Designer generated code
		private void InitializeComponent()
		{
			this.label3 = new System.Windows.Forms.Label();
			this.CompressionTrackBar = new System.Windows.Forms.TrackBar();
			this.ConvertScannedToJPEGBox = new System.Windows.Forms.CheckBox();
			this.CancelBtn = new System.Windows.Forms.Button();
			this.OKBtn = new System.Windows.Forms.Button();
			this.LowCompSetLabel = new System.Windows.Forms.Label();
			this.HighCompSetLabel = new System.Windows.Forms.Label();
			this.ConvertImportedToJPEGBox = new System.Windows.Forms.CheckBox();
			((System.ComponentModel.ISupportInitialize)(this.CompressionTrackBar)).BeginInit();
			this.SuspendLayout();
			// 
			// label3
			// 
			this.label3.AutoSize = true;
			this.label3.Location = new System.Drawing.Point(118, 73);
			this.label3.Name = "label3";
			this.label3.Size = new System.Drawing.Size(127, 13);
			this.label3.TabIndex = 13;
			this.label3.Text = "JPEG Compression Level:";
			// 
			// CompressionTrackBar
			// 
			this.CompressionTrackBar.Location = new System.Drawing.Point(121, 89);
			this.CompressionTrackBar.Maximum = 100;
			this.CompressionTrackBar.Name = "CompressionTrackBar";
			this.CompressionTrackBar.Size = new System.Drawing.Size(199, 45);
			this.CompressionTrackBar.TabIndex = 2;
			this.CompressionTrackBar.TickFrequency = 5;
			// 
			// ConvertScannedToJPEGBox
			// 
			this.ConvertScannedToJPEGBox.AutoSize = true;
			this.ConvertScannedToJPEGBox.Location = new System.Drawing.Point(12, 12);
			this.ConvertScannedToJPEGBox.Name = "ConvertScannedToJPEGBox";
			this.ConvertScannedToJPEGBox.Size = new System.Drawing.Size(421, 17);
			this.ConvertScannedToJPEGBox.TabIndex = 0;
			this.ConvertScannedToJPEGBox.Text = "Convert scanned images to JPEG if a non-JPEG format is returned by the scanner?";
			this.ConvertScannedToJPEGBox.UseVisualStyleBackColor = true;
			this.ConvertScannedToJPEGBox.CheckedChanged += new System.EventHandler(this.ConvertToJPEGBox_CheckedChanged);
			// 
			// CancelBtn
			// 
			this.CancelBtn.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
			this.CancelBtn.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			this.CancelBtn.Location = new System.Drawing.Point(356, 162);
			this.CancelBtn.Name = "CancelBtn";
			this.CancelBtn.Size = new System.Drawing.Size(75, 25);
			this.CancelBtn.TabIndex = 11;
			this.CancelBtn.Text = "Cancel";
			this.CancelBtn.UseVisualStyleBackColor = true;
			// 
			// OKBtn
			// 
			this.OKBtn.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
			this.OKBtn.DialogResult = System.Windows.Forms.DialogResult.OK;
			this.OKBtn.Location = new System.Drawing.Point(275, 162);
			this.OKBtn.Name = "OKBtn";
			this.OKBtn.Size = new System.Drawing.Size(75, 25);
			this.OKBtn.TabIndex = 10;
			this.OKBtn.Text = "OK";
			this.OKBtn.UseVisualStyleBackColor = true;
			// 
			// LowCompSetLabel
			// 
			this.LowCompSetLabel.AutoSize = true;
			this.LowCompSetLabel.Location = new System.Drawing.Point(122, 126);
			this.LowCompSetLabel.Name = "LowCompSetLabel";
			this.LowCompSetLabel.Size = new System.Drawing.Size(26, 13);
			this.LowCompSetLabel.TabIndex = 18;
			this.LowCompSetLabel.Text = "Low";
			// 
			// HighCompSetLabel
			// 
			this.HighCompSetLabel.AutoSize = true;
			this.HighCompSetLabel.Location = new System.Drawing.Point(296, 126);
			this.HighCompSetLabel.Name = "HighCompSetLabel";
			this.HighCompSetLabel.Size = new System.Drawing.Size(28, 13);
			this.HighCompSetLabel.TabIndex = 17;
			this.HighCompSetLabel.Text = "High";
			this.HighCompSetLabel.TextAlign = System.Drawing.ContentAlignment.TopRight;
			// 
			// ConvertImportedToJPEGBox
			// 
			this.ConvertImportedToJPEGBox.AutoSize = true;
			this.ConvertImportedToJPEGBox.Location = new System.Drawing.Point(12, 35);
			this.ConvertImportedToJPEGBox.Name = "ConvertImportedToJPEGBox";
			this.ConvertImportedToJPEGBox.Size = new System.Drawing.Size(334, 17);
			this.ConvertImportedToJPEGBox.TabIndex = 1;
			this.ConvertImportedToJPEGBox.Text = "Convert imported images to JPEG if a non-JPEG format is found?";
			this.ConvertImportedToJPEGBox.UseVisualStyleBackColor = true;
			this.ConvertImportedToJPEGBox.CheckedChanged += new System.EventHandler(this.ConvertToJPEGBox_CheckedChanged);
			// 
			// CompressionSettingsForm
			// 
			this.AcceptButton = this.OKBtn;
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.CancelButton = this.CancelBtn;
			this.ClientSize = new System.Drawing.Size(443, 199);
			this.Controls.Add(this.ConvertImportedToJPEGBox);
			this.Controls.Add(this.LowCompSetLabel);
			this.Controls.Add(this.HighCompSetLabel);
			this.Controls.Add(this.CancelBtn);
			this.Controls.Add(this.OKBtn);
			this.Controls.Add(this.ConvertScannedToJPEGBox);
			this.Controls.Add(this.label3);
			this.Controls.Add(this.CompressionTrackBar);
			this.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Name = "CompressionSettingsForm";
			this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
			this.Text = "Compression Settings";
			((System.ComponentModel.ISupportInitialize)(this.CompressionTrackBar)).EndInit();
			this.ResumeLayout(false);
			this.PerformLayout();
		}
		#endregion
	}
}
