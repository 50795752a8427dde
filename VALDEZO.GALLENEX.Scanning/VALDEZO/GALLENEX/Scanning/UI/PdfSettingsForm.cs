/*
 * A dialog that edits a PdfConversionSettings object in place. The caller assigns the object
 * through the PdfConversionSettings property, and the setter fills the controls while the _loading
 * flag is raised. After that, each control's change handler writes straight back into the same
 * object, so edits reach it as they are made, before OK or Cancel is pressed. The combo boxes hold
 * small wrapper items that compare by value, which lets a selection be set from a stored setting.
 * The Ghostscript path status and the visibility of the JPEG quality box are refreshed after each
 * load and after the edits that affect them.
 */
using System;
using System.ComponentModel;
using System.Windows.Forms;
using System.Drawing;

using VALDEZO.GALLENEX.Scanning;
using VALDEZO.GALLENEX.Scanning.Pdf;
using VALDEZO.GALLENEX.Scanning.Properties;

namespace VALDEZO.GALLENEX.Scanning.UI
{
	internal class PdfSettingsForm : System.Windows.Forms.Form
    {
        #region ConversionItem Class
        /// <summary>
        /// Wraps one ImageConversionTypes value for the format combo box. ToString gives the
        /// display text, and Equals and GetHashCode compare only ConversionType, so SetUIState can
        /// select an entry by passing a fresh instance. ToString throws InvalidOperationException
        /// for any enum value that has no case here, and LoadConversionFormatBox adds every enum
        /// value.
        /// </summary>
        private class ConversionItem
        {
            public readonly PdfConversionSettings.ImageConversionTypes ConversionType;
            public ConversionItem(PdfConversionSettings.ImageConversionTypes conversionType)
            {
                this.ConversionType = conversionType;
            }
            public override string ToString()
            {
                switch (ConversionType)
                {
                    case PdfConversionSettings.ImageConversionTypes.BMP16Bit: return "Bmp - 16 bit";
                    case PdfConversionSettings.ImageConversionTypes.BMP256Colors: return "Bmp - 256 colors";
                    case PdfConversionSettings.ImageConversionTypes.BMPGrayscale: return "Bmp - Grayscale";
                    case PdfConversionSettings.ImageConversionTypes.BMPMono: return "Bmp - Monochrome";
                    case PdfConversionSettings.ImageConversionTypes.JPEG: return "Jpeg";
                    case PdfConversionSettings.ImageConversionTypes.JPEGGrayscale: return "Jpeg - Grayscale";
                    case PdfConversionSettings.ImageConversionTypes.PNG24BitRGB: return "Png - 24 bit, RGB";
                    case PdfConversionSettings.ImageConversionTypes.PNG32BitRGBA: return "Png - 32 bit, RGB+Alpha";
                    case PdfConversionSettings.ImageConversionTypes.PNG8Bit16Color: return "Png - 8 bit, 16 color";
                    case PdfConversionSettings.ImageConversionTypes.PNG8Bit256Color: return "Png - 8 bit, 256 color";
                    case PdfConversionSettings.ImageConversionTypes.PNG8BitMono: return "Png - 8 bit, Monochrome";
                    case PdfConversionSettings.ImageConversionTypes.PNGGrayscale: return "Png - Grayscale";
                    case PdfConversionSettings.ImageConversionTypes.Tiff12BitRGB: return "Tiff - 12 bit, RGB";
                    case PdfConversionSettings.ImageConversionTypes.Tiff24BitRGB: return "Tiff - 24 bit, RGB";
                    case PdfConversionSettings.ImageConversionTypes.TiffGrayscale: return "Tiff - Grayscale";
                    default:
                        throw new InvalidOperationException();
                }
            }
            public override bool Equals(object obj)
            {
                return obj != null && obj is ConversionItem && ((ConversionItem)obj).ConversionType == this.ConversionType;
            }
            public override int GetHashCode()
            {
                return this.ConversionType.GetHashCode();
            }
        }
        #endregion

        #region ResolutionItem Class
        /// <summary>
        /// Wraps a resolution for the resolution combo box. It compares by value like
        /// ConversionItem and displays, for example, 300 as "300x300".
        /// </summary>
        private class ResolutionItem
        {
            public readonly int Resolution;
            public ResolutionItem(int resolution)
            {
                this.Resolution = resolution;
            }
            public override string ToString()
            {
                return string.Format("{0}x{0}", this.Resolution);
            }
            public override bool Equals(object obj)
            {
                return obj != null && obj is ResolutionItem && ((ResolutionItem)obj).Resolution == this.Resolution;
            }
            public override int GetHashCode()
            {
                return this.Resolution.GetHashCode();
            }
        }
        #endregion


        /// <summary>
        /// Raised while the settings setter pushes values into the controls, so the change handlers
        /// ignore the events that this programmatic update raises instead of writing the same
        /// values back.
        /// </summary>
        bool _loading = false;
        /// <summary>
        /// The object being edited, shared by reference with whoever assigned it; the handlers
        /// modify it directly.
        /// </summary>
        private PdfConversionSettings _pdfConversionSettings;
        private IContainer components;
        private Button CancelBtn;
        private Button OKBtn;
        private GroupBox groupBox1;
        private Button GSExeBrowseBtn;
        private Label label1;
        private TextBox GSExeBox;
        private Label label2;
        private ComboBox ConversionFormatBox;
        private Label label3;
        private ComboBox ResolutionBox;
        private Label JpegQualityLabel;
        private NumericUpDown JpegQualityBox;
        private Label GSExeFoundLabel;
        private PictureBox GSExeFoundPic;
        private OpenFileDialog SelectGSLocation;
        /// <summary>
        /// Created on first use by BeginWait and reused afterwards.
        /// </summary>
        private WaitCounter _waitCounter;
        private Button DefaultsBtn;

        /// <summary>
        /// The lists must be filled before any settings are assigned, or SetUIState would find no
        /// item to select.
        /// </summary>
        public PdfSettingsForm()
        {
            this.InitializeComponent();

            this.LoadConversionFormatBox();
            this.LoadResolutionBox();
        }

        /// <summary>
        /// Helper method to show an error to the user
        /// </summary>
        private void ShowError(Exception ex)
        {
            try
            {
                MessageBox.Show(this, ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
            catch { }
        }
        /// <summary>
        /// Assigning null stores null and leaves the controls unchanged. A non-null value reloads
        /// every control, and the finally block clears _loading even if SetUIState throws.
        /// </summary>
        [System.ComponentModel.DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [System.ComponentModel.Browsable(false)]
        public PdfConversionSettings PdfConversionSettings
        {
            get { return _pdfConversionSettings; }
            set
            {
                _loading = true;
                try
                {
                    _pdfConversionSettings = value;
                    if (_pdfConversionSettings != null)
                    {
                        SetUIState();
                    }
                }
                finally
                {
                    _loading = false;
                }
            }
        }

        /// <summary>
        /// Calls Form.Validate so the focused control is validated; any exception is shown. The
        /// dialog itself closes through the button's DialogResult.OK.
        /// </summary>
        private void OKBtn_Click(object sender, EventArgs e)
        {
            try
            {
                Validate();
            }
            catch (Exception ex)
            {
                ShowError(ex);
            }
        }
        private void LoadConversionFormatBox()
        {
            this.ConversionFormatBox.Items.Clear();

            // Adds one item per enum member, in the order Enum.GetValues returns them, which is
            // sorted by underlying value.
            foreach (PdfConversionSettings.ImageConversionTypes conversionType
                        in Enum.GetValues(typeof(PdfConversionSettings.ImageConversionTypes)))
            {
                ConversionFormatBox.Items.Add(new ConversionItem(conversionType));
            }
        }

        private void LoadResolutionBox()
        {
            this.ResolutionBox.Items.Clear();

            // These are the only resolutions offered. If a stored Resolution is not in this list,
            // for example 400, no item equals it and the box keeps its previous selection.
            this.ResolutionBox.Items.Add(new ResolutionItem(50));
            this.ResolutionBox.Items.Add(new ResolutionItem(75));
            this.ResolutionBox.Items.Add(new ResolutionItem(100));
            this.ResolutionBox.Items.Add(new ResolutionItem(150));
            this.ResolutionBox.Items.Add(new ResolutionItem(200));
            this.ResolutionBox.Items.Add(new ResolutionItem(250));
            this.ResolutionBox.Items.Add(new ResolutionItem(300));
            this.ResolutionBox.Items.Add(new ResolutionItem(500));
            this.ResolutionBox.Items.Add(new ResolutionItem(600));
        }


        /// <summary>
        /// Displays InternalPathToGSExecutable, not PathToGSExecutable. Selections use new wrapper
        /// instances that match list entries through Equals. Setting JpegQualityBox.Value throws
        /// ArgumentOutOfRangeException if the stored quality lies outside the control's Minimum to
        /// Maximum range, which is the NumericUpDown default of 0 to 100 because
        /// InitializeComponent does not change it.
        /// </summary>
        private void SetUIState()
        {
            GSExeBox.Text = _pdfConversionSettings.InternalPathToGSExecutable;

            ConversionFormatBox.SelectedItem = new ConversionItem(_pdfConversionSettings.ImageConversionType);

            ResolutionBox.SelectedItem = new ResolutionItem(_pdfConversionSettings.Resolution);

            JpegQualityBox.Value = _pdfConversionSettings.JpegQuality;

            // Called explicitly because the change handlers skip their own status updates while
            // _loading is set.
            UpdateGSExeStatus();
            UpdateConversionTypeStatus();
        }

        /// <summary>
        /// Runs on every keystroke: it stores the text through the PathToGSExecutable setter and
        /// re-checks validity, so the icon follows the typed path.
        /// </summary>
        private void GSExeBox_TextChanged(object sender, EventArgs e)
        {
            try
            {
                if (!_loading && _pdfConversionSettings != null)
                {
                    this._pdfConversionSettings.PathToGSExecutable = this.GSExeBox.Text;
                    UpdateGSExeStatus();
                }
            }
            catch (Exception ex)
            {
                ShowError(ex);
            }
        }

        private void ConversionFormatBox_SelectedIndexChanged(object sender, EventArgs e)
        {
            try
            {
                if (!_loading && _pdfConversionSettings != null)
                {
                    // SelectedItem is null when no entry is selected; the type is then left
                    // unchanged, but the quality visibility is still refreshed.
                    if (this.ConversionFormatBox.SelectedItem != null)
                        this._pdfConversionSettings.ImageConversionType =
                                ((ConversionItem)this.ConversionFormatBox.SelectedItem).ConversionType;
                    UpdateConversionTypeStatus();
                }
            }
            catch (Exception ex)
            {
                ShowError(ex);
            }
        }

        private void ResolutionBox_SelectedIndexChanged(object sender, EventArgs e)
        {
            try
            {
                if (!_loading && _pdfConversionSettings != null && this.ResolutionBox.SelectedItem != null)
                    this._pdfConversionSettings.Resolution = ((ResolutionItem)this.ResolutionBox.SelectedItem).Resolution;
            }
            catch (Exception ex)
            {
                ShowError(ex);
            }
        }


        /// <summary>
        /// The decimal from the spinner is truncated to int before it is stored.
        /// </summary>
        private void JpegQualityBox_ValueChanged(object sender, EventArgs e)
        {
            try
            {
                if (!_loading && _pdfConversionSettings != null)
                    _pdfConversionSettings.JpegQuality = (int)this.JpegQualityBox.Value;
            }
            catch (Exception ex)
            {
                ShowError(ex);
            }
        }

        /// <summary>
        /// The quality controls are shown only for the two JPEG types; every other type hides them.
        /// </summary>
        private void UpdateConversionTypeStatus()
        {
            bool showQuality = false;
            switch (_pdfConversionSettings.ImageConversionType)
            {
                case PdfConversionSettings.ImageConversionTypes.JPEG:
                case PdfConversionSettings.ImageConversionTypes.JPEGGrayscale:
                    showQuality = true;
                    break;
            }
            this.JpegQualityLabel.Visible = showQuality;
            this.JpegQualityBox.Visible = showQuality;
        }

        /// <summary>
        /// Reads IsPathToGSExecutableValid from the settings object and needs
        /// _pdfConversionSettings to be non-null.
        /// </summary>
        private void UpdateGSExeStatus()
        {

            if (this._pdfConversionSettings.IsPathToGSExecutableValid)
            {
                this.GSExeFoundPic.Image = Resources.check_valid;
                this.GSExeFoundLabel.Text = "The Ghostscript API was found";
            }
            else
            {
                this.GSExeFoundPic.Image = Resources.warning2;
                this.GSExeFoundLabel.Text = "The Ghostscript API was NOT found";
            }
        }

        private void GSExeBrowseBtn_Click(object sender, EventArgs e)
        {
            try
            {
                DialogResult result = SelectGSLocation.ShowDialog(this);
                if (result == DialogResult.OK)
                {
                    // Stores the chosen file as a path relative to Config.BasePath. Setting Text
                    // raises GSExeBox_TextChanged, and that handler saves the path into the
                    // settings.
                    GSExeBox.Text = Globals.RelativePathTo(Config.BasePath, SelectGSLocation.FileName);
                }
            }
            catch (Exception ex)
            {
                ShowError(ex);
            }
        }

        /// <summary>
        /// Builds a fresh settings object and keeps the current Ghostscript path only when it is
        /// valid. Because it goes through the property setter, the controls reload, but the form
        /// now edits a new object, so a caller must read PdfConversionSettings back after the
        /// dialog closes instead of relying on its earlier reference.
        /// </summary>
        private void DefaultsBtn_Click(object sender, EventArgs e)
        {
            try
            {
                var defaults = new PdfConversionSettings();
                if (_pdfConversionSettings.IsPathToGSExecutableValid)
                {
                    defaults.PathToGSExecutable = _pdfConversionSettings.InternalPathToGSExecutable;
                }

                this.PdfConversionSettings = defaults;
            }
            catch (Exception ex)
            {
                ShowError(ex);
            }
        }

        /// <summary>
        /// Creates the WaitCounter for this form on first call and returns the IDisposable from its
        /// BeginWait.
        /// </summary>
        protected System.IDisposable BeginWait()
        {
            if (_waitCounter == null)
                _waitCounter = new WaitCounter(this);
            return _waitCounter.BeginWait();
        }
        /// <summary>
        /// Releases the designer component container when disposing, then lets the base Form
        /// release the controls.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Designer-generated layout. It creates the controls, wires the OK, browse, defaults and
        /// change handlers, and sets OK and Cancel as the form's accept and cancel buttons. The
        /// SuspendLayout and BeginInit calls are paired with ResumeLayout and EndInit at the end so
        /// layout runs once after every property is set.
        /// </summary>
        private void InitializeComponent()
        {
            this.CancelBtn = new System.Windows.Forms.Button();
            this.OKBtn = new System.Windows.Forms.Button();
            this.groupBox1 = new System.Windows.Forms.GroupBox();
            this.GSExeFoundLabel = new System.Windows.Forms.Label();
            this.GSExeFoundPic = new System.Windows.Forms.PictureBox();
            this.GSExeBrowseBtn = new System.Windows.Forms.Button();
            this.label1 = new System.Windows.Forms.Label();
            this.GSExeBox = new System.Windows.Forms.TextBox();
            this.label2 = new System.Windows.Forms.Label();
            this.ConversionFormatBox = new System.Windows.Forms.ComboBox();
            this.label3 = new System.Windows.Forms.Label();
            this.ResolutionBox = new System.Windows.Forms.ComboBox();
            this.JpegQualityLabel = new System.Windows.Forms.Label();
            this.JpegQualityBox = new System.Windows.Forms.NumericUpDown();
            this.SelectGSLocation = new System.Windows.Forms.OpenFileDialog();
            this.DefaultsBtn = new System.Windows.Forms.Button();
            this.groupBox1.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.GSExeFoundPic)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.JpegQualityBox)).BeginInit();
            this.SuspendLayout();
            // 
            // CancelBtn
            // 
            this.CancelBtn.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.CancelBtn.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.CancelBtn.Location = new System.Drawing.Point(376, 198);
            this.CancelBtn.Name = "CancelBtn";
            this.CancelBtn.Size = new System.Drawing.Size(75, 25);
            this.CancelBtn.TabIndex = 8;
            this.CancelBtn.Text = "Cancel";
            this.CancelBtn.UseVisualStyleBackColor = true;
            // 
            // OKBtn
            // 
            this.OKBtn.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.OKBtn.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.OKBtn.Location = new System.Drawing.Point(295, 198);
            this.OKBtn.Name = "OKBtn";
            this.OKBtn.Size = new System.Drawing.Size(75, 25);
            this.OKBtn.TabIndex = 7;
            this.OKBtn.Text = "OK";
            this.OKBtn.UseVisualStyleBackColor = true;
            this.OKBtn.Click += new System.EventHandler(this.OKBtn_Click);
            // 
            // groupBox1
            // 
            this.groupBox1.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left)
                        | System.Windows.Forms.AnchorStyles.Right)));
            this.groupBox1.Controls.Add(this.GSExeFoundLabel);
            this.groupBox1.Controls.Add(this.GSExeFoundPic);
            this.groupBox1.Controls.Add(this.GSExeBrowseBtn);
            this.groupBox1.Controls.Add(this.label1);
            this.groupBox1.Controls.Add(this.GSExeBox);
            this.groupBox1.Location = new System.Drawing.Point(12, 12);
            this.groupBox1.Name = "groupBox1";
            this.groupBox1.Size = new System.Drawing.Size(439, 92);
            this.groupBox1.TabIndex = 0;
            this.groupBox1.TabStop = false;
            this.groupBox1.Text = "Location of Ghostscript Executable";
            // 
            // GSExeFoundLabel
            // 
            this.GSExeFoundLabel.AutoSize = true;
            this.GSExeFoundLabel.Location = new System.Drawing.Point(45, 67);
            this.GSExeFoundLabel.Margin = new System.Windows.Forms.Padding(1, 0, 3, 0);
            this.GSExeFoundLabel.Name = "GSExeFoundLabel";
            this.GSExeFoundLabel.Size = new System.Drawing.Size(155, 13);
            this.GSExeFoundLabel.TabIndex = 3;
            this.GSExeFoundLabel.Text = "The Ghostscript API was found";
            this.GSExeFoundLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // GSExeFoundPic
            // 
            this.GSExeFoundPic.Image = global::VALDEZO.GALLENEX.Scanning.Properties.Resources.check_valid;
            this.GSExeFoundPic.Location = new System.Drawing.Point(25, 64);
            this.GSExeFoundPic.Name = "GSExeFoundPic";
            this.GSExeFoundPic.Size = new System.Drawing.Size(16, 16);
            this.GSExeFoundPic.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize;
            this.GSExeFoundPic.TabIndex = 2;
            this.GSExeFoundPic.TabStop = false;
            // 
            // GSExeBrowseBtn
            // 
            this.GSExeBrowseBtn.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.GSExeBrowseBtn.AutoSize = true;
            this.GSExeBrowseBtn.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.GSExeBrowseBtn.Location = new System.Drawing.Point(404, 18);
            this.GSExeBrowseBtn.Name = "GSExeBrowseBtn";
            this.GSExeBrowseBtn.Size = new System.Drawing.Size(29, 23);
            this.GSExeBrowseBtn.TabIndex = 1;
            this.GSExeBrowseBtn.Text = "...";
            this.GSExeBrowseBtn.UseVisualStyleBackColor = true;
            this.GSExeBrowseBtn.Click += new System.EventHandler(this.GSExeBrowseBtn_Click);
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label1.Location = new System.Drawing.Point(22, 44);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(351, 13);
            this.label1.TabIndex = 1;
            this.label1.Text = "Leave this blank to use the default location. Relative paths are allowed.";
            // 
            // GSExeBox
            // 
            this.GSExeBox.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left)
                        | System.Windows.Forms.AnchorStyles.Right)));
            this.GSExeBox.Location = new System.Drawing.Point(25, 20);
            this.GSExeBox.Name = "GSExeBox";
            this.GSExeBox.Size = new System.Drawing.Size(373, 21);
            this.GSExeBox.TabIndex = 0;
            this.GSExeBox.TextChanged += new System.EventHandler(this.GSExeBox_TextChanged);
            // 
            // label2
            // 
            this.label2.AutoSize = true;
            this.label2.Location = new System.Drawing.Point(12, 124);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(102, 13);
            this.label2.TabIndex = 1;
            this.label2.Text = "Conversion Format:";
            // 
            // ConversionFormatBox
            // 
            this.ConversionFormatBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.ConversionFormatBox.FormattingEnabled = true;
            this.ConversionFormatBox.Location = new System.Drawing.Point(120, 121);
            this.ConversionFormatBox.Name = "ConversionFormatBox";
            this.ConversionFormatBox.Size = new System.Drawing.Size(144, 21);
            this.ConversionFormatBox.TabIndex = 2;
            this.ConversionFormatBox.SelectedIndexChanged += new System.EventHandler(this.ConversionFormatBox_SelectedIndexChanged);
            // 
            // label3
            // 
            this.label3.AutoSize = true;
            this.label3.Location = new System.Drawing.Point(12, 151);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(61, 13);
            this.label3.TabIndex = 5;
            this.label3.Text = "Resolution:";
            // 
            // ResolutionBox
            // 
            this.ResolutionBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.ResolutionBox.FormattingEnabled = true;
            this.ResolutionBox.Location = new System.Drawing.Point(120, 148);
            this.ResolutionBox.Name = "ResolutionBox";
            this.ResolutionBox.Size = new System.Drawing.Size(144, 21);
            this.ResolutionBox.TabIndex = 6;
            this.ResolutionBox.SelectedIndexChanged += new System.EventHandler(this.ResolutionBox_SelectedIndexChanged);
            // 
            // JpegQualityLabel
            // 
            this.JpegQualityLabel.AutoSize = true;
            this.JpegQualityLabel.Location = new System.Drawing.Point(292, 124);
            this.JpegQualityLabel.Name = "JpegQualityLabel";
            this.JpegQualityLabel.Size = new System.Drawing.Size(72, 13);
            this.JpegQualityLabel.TabIndex = 3;
            this.JpegQualityLabel.Text = "JPEG Quality:";
            // 
            // JpegQualityBox
            // 
            this.JpegQualityBox.Location = new System.Drawing.Point(370, 121);
            this.JpegQualityBox.Name = "JpegQualityBox";
            this.JpegQualityBox.Size = new System.Drawing.Size(57, 21);
            this.JpegQualityBox.TabIndex = 4;
            this.JpegQualityBox.ValueChanged += new System.EventHandler(this.JpegQualityBox_ValueChanged);
            // 
            // SelectGSLocation
            // 
            this.SelectGSLocation.FileName = "gswin32c.exe";
            this.SelectGSLocation.Filter = "Ghostscript Exe|gswin32c.exe|All Files|*.*";
            this.SelectGSLocation.Title = "Select location of Ghostscript API Exectuable";
            // 
            // DefaultsBtn
            // 
            this.DefaultsBtn.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
            this.DefaultsBtn.Location = new System.Drawing.Point(15, 198);
            this.DefaultsBtn.Name = "DefaultsBtn";
            this.DefaultsBtn.Size = new System.Drawing.Size(99, 25);
            this.DefaultsBtn.TabIndex = 9;
            this.DefaultsBtn.TabStop = false;
            this.DefaultsBtn.Text = "Restore Defaults";
            this.DefaultsBtn.UseVisualStyleBackColor = true;
            this.DefaultsBtn.Click += new System.EventHandler(this.DefaultsBtn_Click);
            // 
            // PdfSettingsForm
            // 
            this.AcceptButton = this.OKBtn;
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.CancelButton = this.CancelBtn;
            this.ClientSize = new System.Drawing.Size(463, 235);
            this.Controls.Add(this.DefaultsBtn);
            this.Controls.Add(this.JpegQualityBox);
            this.Controls.Add(this.JpegQualityLabel);
            this.Controls.Add(this.ResolutionBox);
            this.Controls.Add(this.label3);
            this.Controls.Add(this.ConversionFormatBox);
            this.Controls.Add(this.label2);
            this.Controls.Add(this.groupBox1);
            this.Controls.Add(this.CancelBtn);
            this.Controls.Add(this.OKBtn);
            this.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "PdfSettingsForm";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "PDF Conversion Settings";
            this.groupBox1.ResumeLayout(false);
            this.groupBox1.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.GSExeFoundPic)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.JpegQualityBox)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();

        }
    }
}
