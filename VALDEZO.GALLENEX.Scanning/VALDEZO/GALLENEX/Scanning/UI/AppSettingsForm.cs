/*
 * Shows an AppConfig's image cache folder and transmit schedule in a fixed-size modal dialog. The
 * constructor copies the config into the controls, using a default schedule when the config has
 * none. SetUIState enables only the input that belongs to the checked schedule button. When OK is
 * clicked, OKBtn_Click builds a new TransmitSchedule and stores it, with the trimmed path, on the
 * config; Cancel has no handler, so nothing is written.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using VALDEZO.GALLENEX.Scanning.Common;
using VALDEZO.GALLENEX.Scanning.Settings;

namespace VALDEZO.GALLENEX.Scanning.UI
{
	/// <summary>
	/// Edits the image cache folder and the transmit schedule of the given AppConfig. OK writes the
	/// choices into that instance; the caller saves it.
	/// </summary>
	public class AppSettingsForm : Form
	{
		private readonly AppConfig _config;

		private System.Windows.Forms.Label label1;
		private System.Windows.Forms.TextBox ImageCachePathBox;
		private System.Windows.Forms.Button BrowseBtn;
		private System.Windows.Forms.GroupBox ScheduleGroupBox;
		private System.Windows.Forms.RadioButton AutomaticBtn;
		private System.Windows.Forms.RadioButton IntervalBtn;
		private System.Windows.Forms.NumericUpDown IntervalBox;
		private System.Windows.Forms.Label label2;
		private System.Windows.Forms.RadioButton DailyBtn;
		private System.Windows.Forms.DateTimePicker DailyTimePicker;
		private System.Windows.Forms.Button CancelBtn;
		private System.Windows.Forms.Button OKBtn;
		private System.Windows.Forms.FolderBrowserDialog FolderDialog;

		public AppSettingsForm(AppConfig config)
		{
			InitializeComponent();

			_config = config;
			// An empty box stands for the default folder (.\Batches beside the program).
			ImageCachePathBox.Text = config.InternalImageCachePath;

			// The default schedule is only displayed here; the config still has no schedule unless
			// OK is clicked.
			TransmitSchedule sched = config.TransmitSchedule ?? AppConfig.CreateDefaultTransmitSchedule();
			// If ScheduleType matches none of the three, every button stays unchecked, and
			// clicking OK would then store Daily.
			AutomaticBtn.Checked = (sched.ScheduleType == ScheduleType.Automatic);
			IntervalBtn.Checked = (sched.ScheduleType == ScheduleType.Interval);
			DailyBtn.Checked = (sched.ScheduleType == ScheduleType.Daily);
			// A schedule that never had an interval keeps the box's own default (60).
			if (sched.MinuteIntervalCount > 0)
				IntervalBox.Value = Math.Min(IntervalBox.Maximum, sched.MinuteIntervalCount);
			// Only the time of day matters; today's date is added so the picker gets a usable
			// DateTime.
			DailyTimePicker.Value = DateTime.Today.Add(sched.DailyTime.TimeOfDay);

			// Called explicitly because CheckedChanged fires only on an actual change, so a button
			// that stays unchecked would leave both inputs in their designer state.
			SetUIState();
		}

		private void SetUIState()
		{
			IntervalBox.Enabled = IntervalBtn.Checked;
			DailyTimePicker.Enabled = DailyBtn.Checked;
		}

		private void ScheduleBtn_CheckedChanged(object sender, EventArgs e)
		{
			SetUIState();
		}

		private void BrowseBtn_Click(object sender, EventArgs e)
		{
			// The dialog starts at the config's ImageCachePath, not at whatever is typed in the
			// box.
			FolderDialog.SelectedPath = _config.ImageCachePath;
			if (FolderDialog.ShowDialog(this) == DialogResult.OK)
				ImageCachePathBox.Text = FolderDialog.SelectedPath;
		}

		private void OKBtn_Click(object sender, EventArgs e)
		{
			string path = ImageCachePathBox.Text.Trim();
			// Blank or whitespace-only text becomes null, which the label presents as the default
			// folder.
			_config.InternalImageCachePath = (path.Length == 0) ? null : path;

			TransmitSchedule sched = new TransmitSchedule();
			if (AutomaticBtn.Checked)
				sched.ScheduleType = ScheduleType.Automatic;
			else if (IntervalBtn.Checked)
				sched.ScheduleType = ScheduleType.Interval;
			else
				sched.ScheduleType = ScheduleType.Daily;
			// Interval and daily time are stored whichever type is chosen, so the unused value
			// survives a later switch.
			sched.MinuteIntervalCount = (int)IntervalBox.Value;
			TimeSpan time = DailyTimePicker.Value.TimeOfDay;
			// Seconds and the picker's date are dropped: a pick of 14:30:45 is stored as 14:30:00
			// on year 1, January 1.
			sched.DailyTime = new DateTime(1, 1, 1, time.Hours, time.Minutes, 0);
			_config.TransmitSchedule = sched;
		}

		#region Windows Form Designer generated code
		/// <summary>
		/// IntervalBox allows 1 to 1440, which is why the constructor clamps with Math.Min.
		/// </summary>
		private void InitializeComponent()
		{
			this.label1 = new System.Windows.Forms.Label();
			this.ImageCachePathBox = new System.Windows.Forms.TextBox();
			this.BrowseBtn = new System.Windows.Forms.Button();
			this.ScheduleGroupBox = new System.Windows.Forms.GroupBox();
			this.AutomaticBtn = new System.Windows.Forms.RadioButton();
			this.IntervalBtn = new System.Windows.Forms.RadioButton();
			this.IntervalBox = new System.Windows.Forms.NumericUpDown();
			this.label2 = new System.Windows.Forms.Label();
			this.DailyBtn = new System.Windows.Forms.RadioButton();
			this.DailyTimePicker = new System.Windows.Forms.DateTimePicker();
			this.CancelBtn = new System.Windows.Forms.Button();
			this.OKBtn = new System.Windows.Forms.Button();
			this.FolderDialog = new System.Windows.Forms.FolderBrowserDialog();
			this.ScheduleGroupBox.SuspendLayout();
			((System.ComponentModel.ISupportInitialize)(this.IntervalBox)).BeginInit();
			this.SuspendLayout();
			// 
			// label1
			// 
			this.label1.AutoSize = true;
			this.label1.Location = new System.Drawing.Point(12, 12);
			this.label1.Name = "label1";
			this.label1.Size = new System.Drawing.Size(229, 13);
			this.label1.TabIndex = 0;
			this.label1.Text = "Image cache folder (empty for the default):";
			// 
			// ImageCachePathBox
			// 
			this.ImageCachePathBox.Location = new System.Drawing.Point(12, 29);
			this.ImageCachePathBox.Name = "ImageCachePathBox";
			this.ImageCachePathBox.Size = new System.Drawing.Size(320, 21);
			this.ImageCachePathBox.TabIndex = 1;
			// 
			// BrowseBtn
			// 
			this.BrowseBtn.Location = new System.Drawing.Point(338, 27);
			this.BrowseBtn.Name = "BrowseBtn";
			this.BrowseBtn.Size = new System.Drawing.Size(75, 25);
			this.BrowseBtn.TabIndex = 2;
			this.BrowseBtn.Text = "Browse...";
			this.BrowseBtn.UseVisualStyleBackColor = true;
			this.BrowseBtn.Click += new System.EventHandler(this.BrowseBtn_Click);
			// 
			// ScheduleGroupBox
			// 
			this.ScheduleGroupBox.Controls.Add(this.AutomaticBtn);
			this.ScheduleGroupBox.Controls.Add(this.IntervalBtn);
			this.ScheduleGroupBox.Controls.Add(this.IntervalBox);
			this.ScheduleGroupBox.Controls.Add(this.label2);
			this.ScheduleGroupBox.Controls.Add(this.DailyBtn);
			this.ScheduleGroupBox.Controls.Add(this.DailyTimePicker);
			this.ScheduleGroupBox.Location = new System.Drawing.Point(12, 62);
			this.ScheduleGroupBox.Name = "ScheduleGroupBox";
			this.ScheduleGroupBox.Size = new System.Drawing.Size(401, 100);
			this.ScheduleGroupBox.TabIndex = 3;
			this.ScheduleGroupBox.TabStop = false;
			this.ScheduleGroupBox.Text = "Transmit batches to the server";
			// 
			// AutomaticBtn
			// 
			this.AutomaticBtn.AutoSize = true;
			this.AutomaticBtn.Location = new System.Drawing.Point(12, 20);
			this.AutomaticBtn.Name = "AutomaticBtn";
			this.AutomaticBtn.Size = new System.Drawing.Size(183, 17);
			this.AutomaticBtn.TabIndex = 0;
			this.AutomaticBtn.Text = "Automatically (as soon as ready)";
			this.AutomaticBtn.UseVisualStyleBackColor = true;
			this.AutomaticBtn.CheckedChanged += new System.EventHandler(this.ScheduleBtn_CheckedChanged);
			// 
			// IntervalBtn
			// 
			this.IntervalBtn.AutoSize = true;
			this.IntervalBtn.Location = new System.Drawing.Point(12, 45);
			this.IntervalBtn.Name = "IntervalBtn";
			this.IntervalBtn.Size = new System.Drawing.Size(54, 17);
			this.IntervalBtn.TabIndex = 1;
			this.IntervalBtn.Text = "Every";
			this.IntervalBtn.UseVisualStyleBackColor = true;
			this.IntervalBtn.CheckedChanged += new System.EventHandler(this.ScheduleBtn_CheckedChanged);
			// 
			// IntervalBox
			// 
			this.IntervalBox.Location = new System.Drawing.Point(110, 43);
			this.IntervalBox.Maximum = new decimal(new int[] { 1440, 0, 0, 0 });
			this.IntervalBox.Minimum = new decimal(new int[] { 1, 0, 0, 0 });
			this.IntervalBox.Name = "IntervalBox";
			this.IntervalBox.Size = new System.Drawing.Size(60, 21);
			this.IntervalBox.TabIndex = 2;
			this.IntervalBox.Value = new decimal(new int[] { 60, 0, 0, 0 });
			// 
			// label2
			// 
			this.label2.AutoSize = true;
			this.label2.Location = new System.Drawing.Point(176, 47);
			this.label2.Name = "label2";
			this.label2.Size = new System.Drawing.Size(44, 13);
			this.label2.TabIndex = 3;
			this.label2.Text = "minutes";
			// 
			// DailyBtn
			// 
			this.DailyBtn.AutoSize = true;
			this.DailyBtn.Location = new System.Drawing.Point(12, 71);
			this.DailyBtn.Name = "DailyBtn";
			this.DailyBtn.Size = new System.Drawing.Size(78, 17);
			this.DailyBtn.TabIndex = 4;
			this.DailyBtn.Text = "Daily at";
			this.DailyBtn.UseVisualStyleBackColor = true;
			this.DailyBtn.CheckedChanged += new System.EventHandler(this.ScheduleBtn_CheckedChanged);
			// 
			// DailyTimePicker
			// 
			this.DailyTimePicker.Format = System.Windows.Forms.DateTimePickerFormat.Time;
			this.DailyTimePicker.Location = new System.Drawing.Point(110, 69);
			this.DailyTimePicker.Name = "DailyTimePicker";
			this.DailyTimePicker.ShowUpDown = true;
			this.DailyTimePicker.Size = new System.Drawing.Size(110, 21);
			this.DailyTimePicker.TabIndex = 5;
			// 
			// CancelBtn
			// 
			this.CancelBtn.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
			this.CancelBtn.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			this.CancelBtn.Location = new System.Drawing.Point(338, 174);
			this.CancelBtn.Name = "CancelBtn";
			this.CancelBtn.Size = new System.Drawing.Size(75, 25);
			this.CancelBtn.TabIndex = 5;
			this.CancelBtn.Text = "Cancel";
			this.CancelBtn.UseVisualStyleBackColor = true;
			// 
			// OKBtn
			// 
			this.OKBtn.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
			this.OKBtn.DialogResult = System.Windows.Forms.DialogResult.OK;
			this.OKBtn.Location = new System.Drawing.Point(257, 174);
			this.OKBtn.Name = "OKBtn";
			this.OKBtn.Size = new System.Drawing.Size(75, 25);
			this.OKBtn.TabIndex = 4;
			this.OKBtn.Text = "OK";
			this.OKBtn.UseVisualStyleBackColor = true;
			this.OKBtn.Click += new System.EventHandler(this.OKBtn_Click);
			// 
			// AppSettingsForm
			// 
			this.AcceptButton = this.OKBtn;
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.CancelButton = this.CancelBtn;
			this.ClientSize = new System.Drawing.Size(425, 211);
			this.Controls.Add(this.label1);
			this.Controls.Add(this.ImageCachePathBox);
			this.Controls.Add(this.BrowseBtn);
			this.Controls.Add(this.ScheduleGroupBox);
			this.Controls.Add(this.OKBtn);
			this.Controls.Add(this.CancelBtn);
			this.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Name = "AppSettingsForm";
			this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
			this.Text = "Application Settings";
			this.ScheduleGroupBox.ResumeLayout(false);
			this.ScheduleGroupBox.PerformLayout();
			((System.ComponentModel.ISupportInitialize)(this.IntervalBox)).EndInit();
			this.ResumeLayout(false);
			this.PerformLayout();
		}
		#endregion
	}
}
