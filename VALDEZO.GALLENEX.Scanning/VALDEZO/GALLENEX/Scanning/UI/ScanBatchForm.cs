/*
 * Shows one scan batch's page images and lets the user zoom, rotate, print, delete and restore
 * pages, edit the batch type and comments, move the batch to another database, and then save,
 * accept or delete it through the parent form. The Batch setter fills the list with one row per
 * image file and selects the first page. A selection change assigns CurrentImageFileInfo, which
 * loads the image and then calls SetImageState and SetToolbarState to size the picture and refresh
 * the toolbar. Deleted pages are only held in _deletedImageItems, and their files are removed from
 * disk by CommitChanges just before save or accept. The _settingData flag stops the change
 * handlers from writing back to the batch while the form fills its own controls.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using System.Security;
using System.Security.Principal;
using System.ServiceProcess;
using System.IO;

using VALDEZO.GALLENEX.Scanning.Common;
using VALDEZO.GALLENEX.Scanning.Objects;
using VALDEZO.GALLENEX.Scanning.Settings;
using ELBEFEN.Dravimex.Coms.ObjectModel;
using ELBEFEN.Dravimex.Logging;


namespace VALDEZO.GALLENEX.Scanning.UI
{
	/// <summary>
	/// Summary description for ScanBatchForm.
	/// </summary>
	public class ScanBatchForm : System.Windows.Forms.Form
	{
		#region Declarations

		/// <summary>
		/// Receives the AcceptBatch, DeleteBatch, SaveBatch and DatabaseChanged calls. Only the
		/// public constructor sets it, so the private constructor leaves it null.
		/// </summary>
		MainForm _parent=null;

		/// <summary>
		/// Image owned by this form and shown in ImageBox. It is disposed each time
		/// CurrentImageFileInfo is assigned, and it is null whenever no page is loaded.
		/// </summary>
		Image	_currentImage = null;
		/// <summary>
		/// File that _currentImage came from. The setter keeps it null together with _currentImage
		/// when the file is missing or fails to load.
		/// </summary>
		FileInfo _currentImageFile = null;

		/// <summary>
		/// Zoom mode read by both SetImageState and SetToolbarState. It starts as FitWidth, which
		/// matches the designer's checked FitWidthBtn.
		/// </summary>
		private ZoomViews _zoomView = ZoomViews.FitWidth;
		/// <summary>
		/// Percentage used only in Custom mode, where 100 means one image pixel per screen pixel.
		/// TryParseZoomLevel writes it directly through its ref parameter.
		/// </summary>
		int _customZoomLevel = 100;

		private ScanBatch _batch = null;
		private FileInfo[] _imageFiles = null;

		/// <summary>
		/// List row that carries its image file and its 1-based position in the batch at load time.
		/// Undo uses that position to put a restored row back in its original order.
		/// </summary>
		private class ImageListViewItem:ListViewItem
		{
			public FileInfo ImageFile;
			public int OriginalIndex;

			public ImageListViewItem(FileInfo imageFile)
			{
				this.ImageFile = imageFile;
				this.ImageIndex = 0;
			}
		}

		/// <summary>
		/// Rows removed by DeleteImageBtn, with the most recent last, so undo works as a stack. The
		/// list is created on the first delete, and the files stay on disk until CommitChanges.
		/// </summary>
		private List<ImageListViewItem> _deletedImageItems = null;

		/// <summary>
		/// True while the form itself assigns control values, so that the type, comment and
		/// database handlers do not write to the batch or prompt the user.
		/// </summary>
		private bool _settingData = false;

		private System.ComponentModel.IContainer components;
		private System.Windows.Forms.ToolStrip toolStrip1;
		private System.Windows.Forms.ListView BatchImageList;
		private System.Windows.Forms.ColumnHeader ImageNameColumn;
		private System.Windows.Forms.Panel ImagePanel;
		private System.Windows.Forms.PictureBox ImageBox;
		private System.Windows.Forms.ToolStripLabel toolStripLabel1;
		private System.Windows.Forms.ToolStripButton FitWidthBtn;
		private System.Windows.Forms.ToolStripButton FitPageBtn;
		private System.Windows.Forms.ToolStripComboBox ZoomLevelBox;
		private System.Windows.Forms.ImageList ImageList;
		private System.Windows.Forms.ToolStripSplitButton AcceptBtn;
		private System.Windows.Forms.ToolStripSeparator toolStripSeparator1;
		private System.Windows.Forms.ToolStripMenuItem DeleteBatchBtn;
		private System.Windows.Forms.ToolStripSeparator toolStripSeparator2;
		private System.Windows.Forms.ToolStripButton RotateCounterClockwiseBtn;
		private System.Windows.Forms.ToolStripButton RotateClockwiseBtn;
		private System.Windows.Forms.ToolStripButton DeleteImageBtn;
		private System.Windows.Forms.StatusStrip statusStrip1;
		private System.Windows.Forms.ToolStripStatusLabel FileSizeLabel;
		private System.Windows.Forms.ToolStripStatusLabel FileNameLabel;
		private System.Windows.Forms.ToolStripStatusLabel toolStripStatusLabel1;
		private System.Windows.Forms.ContextMenuStrip ImageMenu;
		private System.Windows.Forms.ToolStripMenuItem OpenImageFolderMenuItem;
		private System.Windows.Forms.Panel BatchInfoPanel;
		private System.Windows.Forms.TableLayoutPanel tableLayoutPanel1;
		private System.Windows.Forms.Label label1;
		private System.Windows.Forms.ComboBox BatchTypeBox;
		private System.Windows.Forms.Label label2;
		private System.Windows.Forms.TextBox BatchCommentsBox;
		private System.Windows.Forms.ToolStripButton SaveAndCloseBtn;
		private System.Windows.Forms.GroupBox groupBox1;
		private System.Windows.Forms.Label label3;
		private System.Windows.Forms.ToolStripButton PrintBtn;
		private System.Windows.Forms.ToolStripSeparator toolStripSeparator3;
		private System.Windows.Forms.PrintDialog ImagePrintDialog;
		private System.Windows.Forms.ComboBox DBBox;
		private System.Windows.Forms.ToolStripSeparator toolStripSeparator4;
		private System.Windows.Forms.ToolStripButton UndoImageDeleteBtn;
		
		#endregion Declarations

		#region Form Initialization

		/// <summary>
		/// Constructor
		/// </summary>
		private ScanBatchForm()
		{
			//
			// Required for Windows Form Designer support
			//
			InitializeComponent();
			// Mono's layout grows the auto-sized info panel with the box anchored inside it, over the
			// pages; it keeps its designed height.
			BatchInfoPanel.AutoSize = false;

			// Both combo lists are filled here, before the public constructor assigns Batch,
			// because the Batch setter selects its database and type through SelectedItem, which
			// can only pick an item already present in Items.
			LoadDatabaseBoxItems();
			LoadBatchTypeBoxItems();
		}

		/// <summary>
		/// Constructor
		/// </summary>
		/// <param name="parent">Parent of the form (MainForm)</param>
		/// <param name="batch">Scan batch to work with</param>
		public ScanBatchForm(MainForm parent, ScanBatch batch):this()
		{
			_parent = parent;
			// Assigning through the property, not the field, fills the image list, the title and
			// the info controls.
			this.Batch = batch;
		}

		/// <summary>
		/// Happens after the form loads.
		/// </summary>
		/// <param name="e"></param>
		protected override void OnLoad(EventArgs e)
		{
			base.OnLoad (e);

			// Keyboard focus starts on the page list rather than on the first tab stop.
			BatchImageList.Focus();

			this.ActiveControl = BatchImageList;
		}

		/// <summary>
		/// Happens when the form resizes.
		/// </summary>
		/// <param name="e"></param>
		protected override void OnResize(EventArgs e)
		{
			base.OnResize (e);

			// FitWidth and FitPage sizes depend on the panel size, so they are recomputed whenever
			// the form resizes and a page is shown.
			if (this.Batch != null && _currentImage != null)
				this.SetImageState();
		}

		/// <summary>
		/// Happens when the form closes
		/// </summary>
		/// <param name="e"></param>
		protected override void OnClosed(EventArgs e)
		{
			base.OnClosed (e);

			// Assigning null disposes the loaded image when the form closes.
			this.CurrentImageFileInfo = null;
		}

		#endregion Form Initialization

		#region Properties
		
		private ScanBatch Batch
		{
			get { return _batch; }
			set
			{
				// The flag and BeginUpdate are paired with the finally block, so both are undone
				// even if loading the batch throws.
				this._settingData = true;
				this.BatchImageList.BeginUpdate();

                try
                {
                    // Drops the previous batch's rows and image before the new batch is taken.
                    if (_batch != null)
                    {
                        this.CurrentImageFileInfo = null;
                        this._imageFiles = null;
                        this.BatchImageList.Items.Clear();
                    }

                    _batch = value;

                    // This runs again here so the image is also cleared when there was no previous
                    // batch.
                    this.CurrentImageFileInfo = null;
                    // The undo history belongs to the old batch. Clearing it stops undo from
                    // restoring rows of another batch and stops CommitChanges from deleting their
                    // files.
                    if (_deletedImageItems != null)
                        _deletedImageItems.Clear();

                    if (_batch != null)
                    {
                        // The {1:M/d} format gives the month and day without the year and without
                        // leading zeros, after the type description.
                        this.Text = String.Format("{0} on {1:M/d} - Scan Batch", _batch.BatchType.Description.Value, _batch.TimeStarted.Value);
                        this.DBBox.SelectedItem = _batch.Database;
                        this.BatchTypeBox.SelectedItem = _batch.BatchType;
                        this.BatchCommentsBox.Text = _batch.UserComments.Value;

                        // May return null, in which case the list stays empty and no image is
                        // shown.
                        this._imageFiles = ScanBatches.GetBatchImageFilePaths(AppConfig.Get(true), _batch);

                        if (this._imageFiles != null)
                        {
                            // Numbering starts at 1 and gives both the row text ("Image 1", "Image
                            // 2", …) and OriginalIndex.
                            int pageNumber = 1;
                            ImageListViewItem listViewFile;

                            foreach (FileInfo file in this._imageFiles)
                            {
                                listViewFile = new ImageListViewItem(file);
                                listViewFile.Text = "Image " + pageNumber.ToString();
                                listViewFile.OriginalIndex = pageNumber;
                                this.BatchImageList.Items.Add(listViewFile);

                                // Only the first row added is selected, and it becomes the current
                                // image. An empty file array leaves the image null.
                                if (this.BatchImageList.Items.Count == 1)
                                {
                                    listViewFile.Selected = true;
                                    this.CurrentImageFileInfo = file;
                                }

                                pageNumber++;
                            }

                            if (this._imageFiles.Length > 0)
                                this.CurrentImageFileInfo = this._imageFiles[0];
                        }
                    }
                    else
                    {
                        this.DBBox.SelectedItem = null;
                        this.BatchTypeBox.SelectedItem = null;
                        this.BatchCommentsBox.Clear();
                    }


                    // Refreshed after the controls are filled. SetEditableState also depends on
                    // the new batch's Status.
                    this.SetToolbarState();
                    this.SetEditableState();
                }
                finally
                {
                    this._settingData = false;
                    this.BatchImageList.EndUpdate();
                }
			}
		}

		/// <summary>
		/// Gets or sets the file system information for the current image
		/// </summary>
		private FileInfo CurrentImageFileInfo
		{
			get { return _currentImageFile; }
			set
			{
				// The old image is disposed before the next one is loaded, so moving between pages
				// does not keep earlier images alive.
				if (_currentImage != null)
				{
					_currentImage.Dispose();
					_currentImage = null;
				}

				// A null or missing file leaves both fields null, which disables the image
				// commands in SetToolbarState.
				if (value == null || !value.Exists)
				{
					_currentImage = null;
					_currentImageFile = null;
				}
				else
				{
					// A load failure is swallowed here. The form then shows no image rather than
					// an error message.
					try
					{
						_currentImage = Globals.ImageFromFile(value.FullName);
						_currentImageFile = value;
					}
					catch
					{
						_currentImage = null;
						_currentImageFile = null;
					}
				}

				// Both refreshes run on every assignment, including null.
				this.SetImageState();
				this.SetToolbarState();
			}
		}

		/// <summary>
		/// Gets the currently selected image
		/// </summary>
		private Image CurrentImage
		{
			get { return _currentImage; }
		}

		#endregion Properties

		#region Miscellaneous
		
		/// <summary>
		/// Sets the state of controls based on whether the batch is editable or not.
		/// </summary>
		private void SetEditableState()
		{
			// Only an Unaccepted batch can be accepted or have its type and comments edited. Any
			// other status, or no batch at all, locks these controls. DBBox is not touched here,
			// because its state is set in LoadDatabaseBoxItems.
			if (this.Batch != null && this.Batch.Status == ScanBatch.Statuses.Unaccepted)
			{
				this.AcceptBtn.Enabled = true;
				this.BatchTypeBox.Enabled = true;
				this.BatchCommentsBox.ReadOnly = false;
			}
			else
			{
				this.AcceptBtn.Enabled = false;
				this.BatchTypeBox.Enabled = false;
				this.BatchCommentsBox.ReadOnly = true;
			}
		}

		/// <summary>
		/// Sets the state of the toolbar buttons and boxes
		/// </summary>
		private void SetToolbarState()
		{
			// With no image, every image command is disabled and the file name is cleared. Undo is
			// handled separately below.
			if (this.CurrentImage == null)
			{
				this.PrintBtn.Enabled = false;
				this.FitWidthBtn.Enabled = false;
				this.FitPageBtn.Enabled = false;
				this.ZoomLevelBox.Enabled = false;
				this.RotateClockwiseBtn.Enabled = false;
				this.RotateCounterClockwiseBtn.Enabled = false;
				this.DeleteImageBtn.Enabled = false;

				this.FileNameLabel.Text = String.Empty;
			}
			else
			{
				this.PrintBtn.Enabled = true;
				this.FitWidthBtn.Enabled = true;
				this.FitPageBtn.Enabled = true;
				this.ZoomLevelBox.Enabled = true;
				// Both fit buttons are unchecked and the zoom text is cleared, then the current
				// mode re-checks its button and writes the effective percentage.
				this.FitWidthBtn.Checked = false;
				this.FitPageBtn.Checked = false;
				this.ZoomLevelBox.Text = String.Empty;

				switch (_zoomView)
				{
					case ZoomViews.FitWidth:
						this.FitWidthBtn.Checked = true;
						if (_currentImage != null)
							this.ZoomLevelBox.Text = String.Format("{0}%", this.Round(((double)this.ImageFitWidth / (double)_currentImage.Width) * 100.0));
						break;
					case ZoomViews.FitPage:
						this.FitPageBtn.Checked = true;
						if (_currentImage != null)
							this.ZoomLevelBox.Text = String.Format("{0}%", this.Round(((double)this.ImagePanel.Height / (double)_currentImage.Height) * 100.0));
						break;
					case ZoomViews.Custom:
						this.ZoomLevelBox.Text = String.Format("{0}%", _customZoomLevel);
						break;
				}

				this.RotateClockwiseBtn.Enabled = true;
				this.RotateCounterClockwiseBtn.Enabled = true;
				this.DeleteImageBtn.Enabled = true;
				// Safe to dereference because the CurrentImageFileInfo setter keeps the file
				// non-null whenever the image is non-null.
				this.FileNameLabel.Text = this.CurrentImageFileInfo.Name;
			}

			// Undo depends only on pending deletions, so it stays enabled even after every page
			// has been deleted.
			this.UndoImageDeleteBtn.Enabled = this.Batch != null && _deletedImageItems != null && _deletedImageItems.Count > 0;

			this.SetImageFileSize();
		}

		/// <summary>
		/// Gets the current image file size and sets the file size label
		/// </summary>
		private void SetImageFileSize()
		{
			if (this.CurrentImage == null)
			{
				this.FileSizeLabel.Text = String.Empty;
				return;
			}

			// Example: 1 byte shows "1 KB", 1025 bytes show "2 KB", and an empty file shows "0
			// KB".
			this.FileSizeLabel.Text = String.Format("{0:0} KB", Math.Ceiling(CurrentImageFileInfo.Length/1024.0));
		}

		/// <summary>
		/// Gets the width of the image when its zoom view is set to fit the width.
		/// </summary>
		private int ImageFitWidth { get { return this.ImagePanel.Width - 17; } }

		/// <summary>
		/// Sets the visual state of the image box based on the image.
		/// </summary>
		private void SetImageState()
		{
			// The scroll position and box location are reset before sizing, so each page or zoom
			// change starts at the top left.
			this.ImageBox.Image = _currentImage;
			this.ImagePanel.AutoScrollPosition = new Point(0, 0);
			this.ImageBox.Location = new Point(0, 0);

			if (_currentImage == null)
			{
				// A small placeholder box is used when there is no image.
				this.ImageBox.Size = new Size(10, 10);
				return;
			}

			switch (_zoomView)
			{
				case ZoomViews.FitWidth:
					this.ImageBox.SizeMode = PictureBoxSizeMode.Zoom;
					// The height keeps the aspect ratio. Example: a 1700×2200 image at a fit width
					// of 688 gives height Round(2200×688/1700) = Round(890.35) = 890.
					this.ImageBox.Size = new Size(this.ImageFitWidth, Round((double)_currentImage.Height * (double)this.ImageFitWidth / (double)_currentImage.Width));
					break;
				case ZoomViews.FitPage:
					this.ImageBox.SizeMode = PictureBoxSizeMode.Zoom;
					// The box takes the whole panel, and Zoom mode fits the page inside it with
					// its aspect ratio kept.
					this.ImageBox.Size = new Size(this.ImagePanel.Width, this.ImagePanel.Height);
					break;
				case ZoomViews.Custom:
					this.ImageBox.SizeMode = PictureBoxSizeMode.Zoom;
					// Example: at 50%, a 1700×2200 image gives an 850×1100 box.
					this.ImageBox.Size = new Size(Round(_currentImage.Width * ((double)_customZoomLevel/100.0)), Round(_currentImage.Height * ((double)_customZoomLevel/100.0)));
					// A box narrower than the panel's client area is centred horizontally.
					// Example: a client width of 700 and a box of 500 give x = 100.
					if (this.ImageBox.Width < this.ImagePanel.ClientSize.Width)
						this.ImageBox.Location = new Point(Round((this.ImagePanel.ClientSize.Width - this.ImageBox.Width)/2.0), 0);
					break;
			}
		}

		/// <summary>
		/// Rounds a double value to the nearest integer
		/// </summary>
		/// <param name="value">Value to round</param>
		/// <returns>The rounded value</returns>
		private int Round(double value)
		{
			// Math.Round with no MidpointRounding argument rounds halves to even, so 2.5 becomes 2
			// and 3.5 becomes 4.
			return (int)Math.Round(value,0);
		}

		/// <summary>
		/// Parses a zoom level
		/// </summary>
		/// <param name="value">The zoom level to scale. If the valie ends with a % symbol, the symbol is ignored.</param>
		/// <param name="zoomLevel">Returns the parsed value</param>
		/// <returns>Returns TRUE if the value could be parsed, otherwise FALSE.</returns>
		private static bool TryParseZoomLevel(string value, ref int zoomLevel)
		{
			// Null or blank text returns false and leaves zoomLevel unchanged.
			if (value == null || value.Trim().Length == 0)
				return false;

			int intValue;
			string stringValue = value.Trim();
			// Outer spaces are trimmed, then trailing % signs, then spaces again. Example: " 75 %
			// " becomes "75 %", then "75 ", then "75", which parses to 75. Any integer is
			// accepted, including zero or negative values.
			if (Int32.TryParse(stringValue.TrimEnd(new char[]{'%'}).Trim(), out intValue))
			{
				// The caller passes _customZoomLevel, so a successful parse updates the field
				// directly.
				zoomLevel = intValue;
				return true;
			}
			else
				return false;
		}

		

		#endregion Miscellaneous

		#region Event Handlers

		
		/// <summary>
		/// Happens when a key gets pressed on the keyboard.
		/// </summary>
		/// <param name="e"></param>
		protected override void OnKeyDown(System.Windows.Forms.KeyEventArgs e)
		{
			// KeyData includes the modifier keys, so only a plain Delete and exactly Ctrl+Z match.
			// For example, Shift+Delete does not.
			switch (e.KeyData)
			{
				case System.Windows.Forms.Keys.Delete:
					// With KeyPreview set, the form sees these keys before child controls. They
					// are ignored while the comments box or zoom box has focus, so Delete and Ctrl+Z
					// keep editing text there. The click handlers are called directly with null
					// arguments.
					if (!BatchCommentsBox.Focused && !ZoomLevelBox.Focused && this.DeleteImageBtn.Enabled && this.DeleteImageBtn.Available)
					{
						this.DeleteImageBtn_Click(null, null);
						e.SuppressKeyPress = true;
						e.Handled = true;
					}
					break;
				case System.Windows.Forms.Keys.Control | System.Windows.Forms.Keys.Z:
					if (!BatchCommentsBox.Focused && !ZoomLevelBox.Focused && this.UndoImageDeleteBtn.Enabled && this.UndoImageDeleteBtn.Available)
					{
						this.UndoImageDeleteBtn_Click(null, null);
						e.SuppressKeyPress = true;
						e.Handled = true;
					}
					break;
			}

			// The base call still raises the KeyDown event for subscribers, even when the key was
			// handled above.
			base.OnKeyDown (e);
		}

		/// <summary>
		/// Happens when the user changes the selected zoom level
		/// </summary>
		/// <param name="sender">Event handler</param>
		/// <param name="e">Arguments</param>
		private void ZoomLevelBox_SelectedIndexChanged(object sender, System.EventArgs e)
		{
			// This handler is also wired to the box's Leave event and is called from
			// ZoomLevelBox_KeyDown on Enter. Text that does not parse leaves the mode unchanged,
			// and the final SetToolbarState then overwrites the box with the current mode's
			// percentage.
			try
			{
				using (this.BeginWait())
				{
					if (ScanBatchForm.TryParseZoomLevel(ZoomLevelBox.Text, ref _customZoomLevel))
					{
						_zoomView = ZoomViews.Custom;
						this.SetToolbarState();
						this.SetImageState();
					}
				}
			}
			catch (Exception ex)
			{
				this.ShowError(ex);
			}
			finally
			{
				this.SetToolbarState();
			}
		}

		/// <summary>
		/// Happens when the user types or presses the zoom level.
		/// </summary>
		/// <param name="sender">Event handler</param>
		/// <param name="e">Arguments</param>
		private void ZoomLevelBox_KeyDown(object sender, System.Windows.Forms.KeyEventArgs e)
		{
			try
			{
				// Only a plain Return applies the typed value. Sender and args are passed through,
				// and the called handler ignores them.
				if (e.KeyData == Keys.Return)
				{
					e.Handled = true;
					this.ZoomLevelBox_SelectedIndexChanged(sender, e);
				}
			}
			catch (Exception ex)
			{
				this.ShowError(ex);
			}
		}

		/// <summary>
		/// Happens when the user clicks the Fit Width button
		/// </summary>
		/// <param name="sender">Event handler</param>
		/// <param name="e">Arguments</param>
		private void FitWidthBtn_Click(object sender, System.EventArgs e)
		{
			try
			{
				using (this.BeginWait())
				{
					// Returns to fit-width mode. The custom percentage is kept for later use.
					_zoomView = ZoomViews.FitWidth;
					this.SetToolbarState();
					this.SetImageState();
				}
			}
			catch (Exception ex)
			{
				this.ShowError(ex);
			}
		}

		/// <summary>
		/// Happens when the user clicks the fit page button
		/// </summary>
		/// <param name="sender">Event handler</param>
		/// <param name="e">Arguments</param>
		private void FitPageBtn_Click(object sender, System.EventArgs e)
		{
			try
			{
				using (this.BeginWait())
				{
					_zoomView = ZoomViews.FitPage;
					this.SetToolbarState();
					this.SetImageState();
				}
			}
			catch (Exception ex)
			{
				this.ShowError(ex);
			}
		}

		/// <summary>
		/// Shows an error message
		/// </summary>
		/// <param name="ex">Exception from which to get the message</param>
		private void ShowError(Exception ex)
		{
			// A failure while showing the message is swallowed, so reporting an error never throws
			// out of an event handler.
			try
			{
				MessageBox.Show(this, ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
			}
			catch
			{}
		}

		/// <summary>
		/// Gets the current selected image list view item
		/// </summary>
		private ImageListViewItem SelectedImageListViewItem
		{
			get
			{
				// MultiSelect is off, so at most one row is selected. The cast holds because every
				// row added is an ImageListViewItem.
				if (BatchImageList.SelectedItems != null && BatchImageList.SelectedItems.Count > 0)
					return (ImageListViewItem)BatchImageList.SelectedItems[0];
				else
					return null;
			}
		}

		/// <summary>
		/// Happens then the user changes the selected image in the image list
		/// </summary>
		/// <param name="sender">Event handler</param>
		/// <param name="e">Arguments</param>
		private void BatchImageList_SelectedIndexChanged(object sender, System.EventArgs e)
		{
			try
			{
				using (this.BeginWait())
				{
					// When nothing is selected, for example while a row is being removed, the
					// shown image is cleared.
					if (this.SelectedImageListViewItem != null)
						CurrentImageFileInfo = this.SelectedImageListViewItem.ImageFile;
					else
						this.CurrentImageFileInfo = null;
				}
			}
			catch (Exception ex)
			{
				this.ShowError(ex);
			}
		}

		/// <summary>
		/// Happens when the user clicks the Rotate Counter Clockwise button
		/// </summary>
		/// <param name="sender">Event handler</param>
		/// <param name="e">Arguments</param>
		private void RotateCounterClockwiseBtn_Click(object sender, System.EventArgs e)
		{
			try
			{
				using (this.BeginWait())
					RotateCurrentImage(false);
			}
			catch (Exception ex)
			{
				this.ShowError(ex);
			}
		}

		/// <summary>
		/// Happens when the user clicks the Rotate Clockwise button
		/// </summary>
		/// <param name="sender">Event handler</param>
		/// <param name="e">Arguments</param>
		private void RotateClockwiseBtn_Click(object sender, System.EventArgs e)
		{
			try
			{
				using (this.BeginWait())
					this.RotateCurrentImage(true);
			}
			catch (Exception ex)
			{
				this.ShowError(ex);
			}
		}

		/// <summary>
		/// Rotates the current image on disk
		/// </summary>
		/// <param name="clockwise">Whether the rotation is clockwise or not</param>
		private void RotateCurrentImage(bool clockwise)
		{
			if (this.CurrentImage != null && this.CurrentImageFileInfo != null)
			{
				// The path is captured first, because the next step sets the property to null.
				string fileName = this.CurrentImageFileInfo.FullName;

				try 
				{
					// Clearing the property disposes the loaded Image before the file is passed to
					// RotateImage. The finally block reloads from the same path even if the
					// rotation throws, and the exception then reaches ShowError in the click
					// handler.
					this.CurrentImageFileInfo = null;
					ImageGlobals.RotateImage(fileName, clockwise);
				}
				finally
				{
					this.CurrentImageFileInfo = new FileInfo(fileName);
				}
			}
		}

		/// <summary>
		/// Happens when the user clicks the accept batch button
		/// </summary>
		/// <param name="sender">Event handler</param>
		/// <param name="e">Arguments</param>
		private void AcceptBtn_ButtonClick(object sender, System.EventArgs e)
		{
			try
			{
				if (this.Batch != null)
				{
					using(this.BeginWait())
					{
						// Pending page deletions are written to disk first. If a delete throws,
						// AcceptBatch is not called, the form stays open and the error is shown.
						this.CommitChanges();
						_parent.AcceptBatch(this.Batch);
						this.Close();
					}
				}
			}
			catch (Exception ex)
			{
				this.ShowError(ex);
			}
		}

		/// <summary>
		/// Happens when the user clicks the delete batch menu item
		/// </summary>
		/// <param name="sender">Event handler</param>
		/// <param name="e">Arguments</param>
		private void DeleteBatchBtn_Click(object sender, System.EventArgs e)
		{
			try
			{
				if (this.Batch != null)
				{
					using(this.BeginWait())
					{
						// The form closes only when DeleteBatch returns true. Pending page
						// deletions are not committed on this path.
						if (_parent.DeleteBatch(this.Batch, true))
						{
							this.Close();
						}
					}
				}
			}
			catch (Exception ex)
			{
				this.ShowError(ex);
			}
		}

		/// <summary>
		/// Happens when the user clicks the delete image button
		/// </summary>
		/// <param name="sender">Event handler</param>
		/// <param name="e">Arguments</param>
		private void DeleteImageBtn_Click(object sender, System.EventArgs e)
		{
			try
			{
				if (this.Batch != null && this.CurrentImage != null && this.CurrentImageFileInfo != null)
				{
					using(this.BeginWait())
					{
						this.CurrentImage.Dispose();
						// curIndex ends at the removed row's old position, where the next row now
						// sits. Example: with rows A, B, C, deleting B selects C at index 1.
						// Deleting the last row leaves curIndex equal to Count, so the image is
						// cleared instead.
						int curIndex = 0;

						foreach (ImageListViewItem listViewItem in this.BatchImageList.Items)
						{
							if (listViewItem.ImageFile.FullName == this.CurrentImageFileInfo.FullName)
							{
								this.BatchImageList.Items.Remove(listViewItem);

								if (_deletedImageItems == null)
									_deletedImageItems = new List<ImageListViewItem>();

								// The row is kept for undo, and its file stays on disk until
								// CommitChanges.
								_deletedImageItems.Add(listViewItem);
								break;
							}

							curIndex++;
						}

						if (curIndex >= this.BatchImageList.Items.Count)
							this.CurrentImageFileInfo = null;
						else
							this.BatchImageList.Items[curIndex].Selected = true;
					}
				}
			}
			catch (Exception ex)
			{
				this.ShowError(ex);
			}
		}

		/// <summary>
		/// Happens when the user clicks the undo image delete button
		/// </summary>
		/// <param name="sender">Event handler</param>
		/// <param name="e">Arguments</param>
		private void UndoImageDeleteBtn_Click(object sender, System.EventArgs e)
		{
			try
			{
				if (this.Batch != null && _deletedImageItems != null && _deletedImageItems.Count > 0)
				{
					using(this.BeginWait())
					{
						// Last in, first out: the most recently deleted page comes back first.
						ImageListViewItem item = _deletedImageItems[_deletedImageItems.Count - 1];
						_deletedImageItems.RemoveAt(_deletedImageItems.Count - 1);

						int index = 0;
						bool didInsert = false;

						// The row is inserted before the first row with a larger OriginalIndex.
						// Example: with Image 1, Image 3 and Image 4 listed, restoring Image 2
						// inserts it at index 1. When no larger index exists, it is appended.
						foreach (ImageListViewItem listItem in this.BatchImageList.Items)
						{
							if (item.OriginalIndex < listItem.OriginalIndex)
							{
								this.BatchImageList.Items.Insert(index, item);
								didInsert = true;
								break;
							}

							index++;
						}

						if (!didInsert)
						{
							this.BatchImageList.Items.Add(item);
							index = this.BatchImageList.Items.Count - 1;
						}

						// Selecting the restored row makes it the current image through
						// BatchImageList_SelectedIndexChanged.
						this.BatchImageList.Items[index].Selected = true;
					}
				}
			}
			catch (Exception ex)
			{
				this.ShowError(ex);
			}
		}

		/// <summary>
		/// Commits all changes made to the batch to disk, including deleting image files.
		/// </summary>
		private void CommitChanges()
		{
			// Files are deleted from the front, and each entry leaves the list only after its
			// Delete returns. If a delete throws, that entry and the ones after it stay pending.
			// FileInfo.Delete does not throw for a file that no longer exists.
			if (_deletedImageItems != null && _deletedImageItems.Count > 0)
			{
				// let's go ahead and delete the files
				while (_deletedImageItems.Count > 0)
				{
					_deletedImageItems[0].ImageFile.Delete();
					_deletedImageItems.RemoveAt(0);
				}
			}
		}

		/// <summary>
		/// Happens when the user clicks the open image folder menu item
		/// </summary>
		/// <param name="sender">Event handler</param>
		/// <param name="e">Arguments</param>
		private void OpenImageFolderMenuItem_Click(object sender, System.EventArgs e)
		{
			try
			{
				// The directory path is passed to Process.Start, so the containing folder is
				// opened by the shell.
				if (CurrentImageFileInfo != null)
					System.Diagnostics.Process.Start(CurrentImageFileInfo.DirectoryName);
			}
			catch (Exception ex)
			{
				this.ShowError(ex);
			}
		}

		/// <summary>
		/// Loads available databases into the DBBox combobox
		/// </summary>
		private void LoadDatabaseBoxItems()
		{
			this.DBBox.Items.Clear();

			foreach (GALLENEXDatabase db in AppConfig.Get().GetRegisteredDatabases())
				this.DBBox.Items.Add(db);

			// The box is enabled only when there is more than one registered database to move
			// between.
			this.DBBox.Enabled = this.DBBox.Items.Count > 1;
		}

		/// <summary>
		/// Loads available batch types into the BatchTypeBox combobox
		/// </summary>
		private void LoadBatchTypeBoxItems()
		{
			this.BatchTypeBox.Items.Clear();

			// Every batch type is listed, whatever the current batch's status.
			foreach (ScanBatchType batchType in ScanBatchTypes.All)
				this.BatchTypeBox.Items.Add(batchType);
		}

		/// <summary>
		/// Happens when the user clicks the save and close button
		/// </summary>
		/// <param name="sender">Event handler</param>
		/// <param name="e">Arguments</param>
		private void SaveAndCloseBtn_Click(object sender, System.EventArgs e)
		{
			try
			{
				if (this.Batch != null)
				{
					using (this.BeginWait())
					{
						this.CommitChanges();
						// Same order as accepting: pending deletions are removed before SaveBatch,
						// and a failure leaves the form open.
						_parent.SaveBatch(this.Batch);
						this.Close();
					}
				}
			}
			catch (Exception ex)
			{
				this.ShowError(ex);
			}
		}

		/// <summary>
		/// Happens when the user changes the batch type selection
		/// </summary>
		/// <param name="sender">Event handler</param>
		/// <param name="e">Arguments</param>
		private void BatchTypeBox_SelectedIndexChanged(object sender, System.EventArgs e)
		{
			// Outside programmatic updates, the selected type is written into the batch object at
			// once.
			if (!_settingData)
				Batch.BatchType = (ScanBatchType)this.BatchTypeBox.SelectedItem;
		}

		/// <summary>
		/// Happens when the user changes the comments
		/// </summary>
		/// <param name="sender">Event handler</param>
		/// <param name="e">Arguments</param>
		private void BatchCommentsBox_TextChanged(object sender, System.EventArgs e)
		{
			// Each edit to the comments updates the batch object's UserComments value directly.
			if (!_settingData)
				Batch.UserComments.Value = this.BatchCommentsBox.Text;
		}

		/// <summary>
		/// Happens when the user clicks the print button
		/// </summary>
		/// <param name="sender">Event handler</param>
		/// <param name="e">Arguments</param>
		private void PrintBtn_Click(object sender, System.EventArgs e)
		{
			try
			{
				if (this.CurrentImage != null)
				{
					// A fresh print document is built for the current page each time. The finally
					// block detaches it from the dialog, whether or not printing ran.
					this.ImagePrintDialog.Document = new ImagePrintDocument(CurrentImageFileInfo.Name, CurrentImage);

					try
					{
						if (this.ImagePrintDialog.ShowDialog(this) == DialogResult.OK)
							this.ImagePrintDialog.Document.Print();
					}
					finally
					{
						this.ImagePrintDialog.Document = null;
					}
				}
			}
			catch (Exception ex)
			{
				this.ShowError(ex);
			}
		}

		/// <summary>
		/// Event handler for when the user changes the selected database
		/// </summary>
		/// <param name="sender">Event handler</param>
		/// <param name="e">Arguments</param>
		private void DBBox_SelectedIndexChanged(object sender, System.EventArgs e)
		{
			try
			{
				if (!_settingData)
				{
					try
					{
						// The as-cast yields null when nothing is selected, and then nothing
						// happens.
						GALLENEXDatabase database = this.DBBox.SelectedItem as GALLENEXDatabase;

						if (database != null)
						{
							if (MessageBox.Show(this, "You have changed the database to which this batch belongs. Are you sure you want to move this batch and its associated images to the new database?", "Change Database?", MessageBoxButtons.OKCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) == DialogResult.Cancel)
							{
								// Cancel puts the box back on the batch's own database without
								// triggering this handler again.
								this.RestoreDatabaseSelection();
							}
							else
							{
								using (this.BeginWait())
								{
									// After the move, the batch is reloaded by ID from the new
									// database. Assigning Batch reruns the setter, which rebuilds
									// the page list and clears the undo list, so deletions still
									// pending at that point are dropped without deleting their
									// files.
									ScanBatches.ChangeDatabase(this.Batch, database);

									this.Batch = ScanBatches.LoadBatch(database, this.Batch.ID.Value);
									// The parent is given the reloaded batch object, not the one
									// the form held before the move.
									this._parent.DatabaseChanged(this.Batch);
								}
							}
						}
					}
					catch
					{
						// Any failure during the move restores the old selection. The exception
						// is then passed on to ShowError.
						RestoreDatabaseSelection();
						throw;
					}
				}
			}
			catch (Exception ex)
			{
				this.ShowError(ex);
			}
		}

		/// <summary>
		/// Restores the database selection back to the Batch.Database setting
		/// </summary>
		private void RestoreDatabaseSelection()
		{
			// The flag keeps the reselection from re-entering DBBox_SelectedIndexChanged and
			// prompting again.
			this._settingData = true;
			try
			{
				this.DBBox.SelectedItem = this.Batch.Database;
			}
			finally
			{
				this._settingData = false;
			}
		}

		#endregion Event Handlers

		#region IW Wait Simulation

		/// <summary>
		/// Created on the first BeginWait call and reused for the life of the form.
		/// </summary>
		WaitCounter _waitCounter = null;

		protected IDisposable BeginWait()
		{
			if (_waitCounter == null)
				_waitCounter = new WaitCounter(this);

			// Callers dispose the returned object, through a using block, when the wait ends.
			return _waitCounter.BeginWait();
		}

		#endregion


		#region Generated Code
		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			// components owns ImageMenu and ImageList, which are disposed with it.
			if( disposing )
			{
				if(components != null)
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}

		#region Windows Form Designer generated code
		/// <summary>
		/// Designer layout and event wiring. KeyPreview is set so the form's OnKeyDown sees keys
		/// first, and the zoom box's Leave event is routed to ZoomLevelBox_SelectedIndexChanged so
		/// typed zoom values apply when focus leaves it.
		/// </summary>
		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(ScanBatchForm));
			this.toolStrip1 = new System.Windows.Forms.ToolStrip();
			this.toolStripSeparator1 = new System.Windows.Forms.ToolStripSeparator();
			this.toolStripSeparator3 = new System.Windows.Forms.ToolStripSeparator();
			this.toolStripLabel1 = new System.Windows.Forms.ToolStripLabel();
			this.ZoomLevelBox = new System.Windows.Forms.ToolStripComboBox();
			this.toolStripSeparator2 = new System.Windows.Forms.ToolStripSeparator();
			this.BatchImageList = new System.Windows.Forms.ListView();
			this.ImageNameColumn = new System.Windows.Forms.ColumnHeader();
			this.ImagePanel = new System.Windows.Forms.Panel();
			this.ImageMenu = new System.Windows.Forms.ContextMenuStrip(this.components);
			this.OpenImageFolderMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.ImageList = new System.Windows.Forms.ImageList(this.components);
			this.statusStrip1 = new System.Windows.Forms.StatusStrip();
			this.toolStripStatusLabel1 = new System.Windows.Forms.ToolStripStatusLabel();
			this.FileNameLabel = new System.Windows.Forms.ToolStripStatusLabel();
			this.FileSizeLabel = new System.Windows.Forms.ToolStripStatusLabel();
			this.BatchInfoPanel = new System.Windows.Forms.Panel();
			this.groupBox1 = new System.Windows.Forms.GroupBox();
			this.tableLayoutPanel1 = new System.Windows.Forms.TableLayoutPanel();
			this.label2 = new System.Windows.Forms.Label();
			this.BatchCommentsBox = new System.Windows.Forms.TextBox();
			this.label1 = new System.Windows.Forms.Label();
			this.BatchTypeBox = new System.Windows.Forms.ComboBox();
			this.label3 = new System.Windows.Forms.Label();
			this.DBBox = new System.Windows.Forms.ComboBox();
			this.ImagePrintDialog = new System.Windows.Forms.PrintDialog();
			this.toolStripSeparator4 = new System.Windows.Forms.ToolStripSeparator();
			this.ImageBox = new System.Windows.Forms.PictureBox();
			this.SaveAndCloseBtn = new System.Windows.Forms.ToolStripButton();
			this.AcceptBtn = new System.Windows.Forms.ToolStripSplitButton();
			this.DeleteBatchBtn = new System.Windows.Forms.ToolStripMenuItem();
			this.PrintBtn = new System.Windows.Forms.ToolStripButton();
			this.FitWidthBtn = new System.Windows.Forms.ToolStripButton();
			this.FitPageBtn = new System.Windows.Forms.ToolStripButton();
			this.RotateCounterClockwiseBtn = new System.Windows.Forms.ToolStripButton();
			this.RotateClockwiseBtn = new System.Windows.Forms.ToolStripButton();
			this.DeleteImageBtn = new System.Windows.Forms.ToolStripButton();
			this.UndoImageDeleteBtn = new System.Windows.Forms.ToolStripButton();
			this.toolStrip1.SuspendLayout();
			this.ImagePanel.SuspendLayout();
			this.ImageMenu.SuspendLayout();
			this.statusStrip1.SuspendLayout();
			this.BatchInfoPanel.SuspendLayout();
			this.groupBox1.SuspendLayout();
			this.tableLayoutPanel1.SuspendLayout();
			((System.ComponentModel.ISupportInitialize)(this.ImageBox)).BeginInit();
			this.SuspendLayout();
			// 
			// toolStrip1
			// 
			this.toolStrip1.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
																						this.SaveAndCloseBtn,
																						this.AcceptBtn,
																						this.toolStripSeparator1,
																						this.PrintBtn,
																						this.toolStripSeparator3,
																						this.toolStripLabel1,
																						this.FitWidthBtn,
																						this.FitPageBtn,
																						this.ZoomLevelBox,
																						this.toolStripSeparator2,
																						this.RotateCounterClockwiseBtn,
																						this.RotateClockwiseBtn,
																						this.toolStripSeparator4,
																						this.DeleteImageBtn,
																						this.UndoImageDeleteBtn});
			this.toolStrip1.Location = new System.Drawing.Point(0, 0);
			this.toolStrip1.Name = "toolStrip1";
			this.toolStrip1.Padding = new System.Windows.Forms.Padding(2, 0, 0, 0);
			this.toolStrip1.Size = new System.Drawing.Size(831, 27);
			this.toolStrip1.TabIndex = 0;
			this.toolStrip1.Text = "toolStrip1";
			// 
			// toolStripSeparator1
			// 
			this.toolStripSeparator1.Name = "toolStripSeparator1";
			this.toolStripSeparator1.Size = new System.Drawing.Size(6, 27);
			// 
			// toolStripSeparator3
			// 
			this.toolStripSeparator3.Name = "toolStripSeparator3";
			this.toolStripSeparator3.Size = new System.Drawing.Size(6, 27);
			// 
			// toolStripLabel1
			// 
			this.toolStripLabel1.Name = "toolStripLabel1";
			this.toolStripLabel1.Size = new System.Drawing.Size(42, 24);
			this.toolStripLabel1.Text = "Zoom:";
			// 
			// ZoomLevelBox
			// 
			this.ZoomLevelBox.AutoSize = false;
			this.ZoomLevelBox.DropDownWidth = 65;
			this.ZoomLevelBox.Items.AddRange(new object[] {
															  "10%",
															  "25%",
															  "50%",
															  "75%",
															  "100%",
															  "125%",
															  "150%",
															  "200%",
															  "250%",
															  "300%"});
			this.ZoomLevelBox.Margin = new System.Windows.Forms.Padding(1, 2, 1, 2);
			this.ZoomLevelBox.MaxDropDownItems = 20;
			this.ZoomLevelBox.Name = "ZoomLevelBox";
			this.ZoomLevelBox.Size = new System.Drawing.Size(65, 23);
			this.ZoomLevelBox.ToolTipText = "Zoom level";
			this.ZoomLevelBox.SelectedIndexChanged += new System.EventHandler(this.ZoomLevelBox_SelectedIndexChanged);
			this.ZoomLevelBox.KeyDown += new System.Windows.Forms.KeyEventHandler(this.ZoomLevelBox_KeyDown);
			this.ZoomLevelBox.Leave += new System.EventHandler(this.ZoomLevelBox_SelectedIndexChanged);
			// 
			// toolStripSeparator2
			// 
			this.toolStripSeparator2.Name = "toolStripSeparator2";
			this.toolStripSeparator2.Size = new System.Drawing.Size(6, 27);
			// 
			// BatchImageList
			// 
			this.BatchImageList.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
																							 this.ImageNameColumn});
			this.BatchImageList.Dock = System.Windows.Forms.DockStyle.Left;
			this.BatchImageList.FullRowSelect = true;
			this.BatchImageList.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable;
			this.BatchImageList.HideSelection = false;
			this.BatchImageList.Location = new System.Drawing.Point(0, 102);
			this.BatchImageList.MultiSelect = false;
			this.BatchImageList.Name = "BatchImageList";
			this.BatchImageList.Size = new System.Drawing.Size(126, 370);
			this.BatchImageList.TabIndex = 1;
			this.BatchImageList.UseCompatibleStateImageBehavior = false;
			this.BatchImageList.View = System.Windows.Forms.View.Details;
			this.BatchImageList.SelectedIndexChanged += new System.EventHandler(this.BatchImageList_SelectedIndexChanged);
			// 
			// ImageNameColumn
			// 
			this.ImageNameColumn.Text = "Images";
			this.ImageNameColumn.Width = 120;
			// 
			// ImagePanel
			// 
			this.ImagePanel.AutoScroll = true;
			this.ImagePanel.BackColor = System.Drawing.Color.White;
			this.ImagePanel.Controls.Add(this.ImageBox);
			this.ImagePanel.Dock = System.Windows.Forms.DockStyle.Fill;
			this.ImagePanel.Location = new System.Drawing.Point(126, 102);
			this.ImagePanel.Name = "ImagePanel";
			this.ImagePanel.Size = new System.Drawing.Size(705, 370);
			this.ImagePanel.TabIndex = 8;
			// 
			// ImageMenu
			// 
			this.ImageMenu.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
																					   this.OpenImageFolderMenuItem});
			this.ImageMenu.Name = "ImageMenu";
			this.ImageMenu.Size = new System.Drawing.Size(202, 26);
			// 
			// OpenImageFolderMenuItem
			// 
			this.OpenImageFolderMenuItem.Name = "OpenImageFolderMenuItem";
			this.OpenImageFolderMenuItem.Size = new System.Drawing.Size(201, 22);
			this.OpenImageFolderMenuItem.Text = "Open Containing Folder";
			this.OpenImageFolderMenuItem.Click += new System.EventHandler(this.OpenImageFolderMenuItem_Click);
			// 
			// ImageList
			// 
			this.ImageList.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("ImageList.ImageStream")));
			this.ImageList.TransparentColor = System.Drawing.Color.Transparent;
			this.ImageList.Images.SetKeyName(0, "page.ico");
			// 
			// statusStrip1
			// 
			this.statusStrip1.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
																						  this.toolStripStatusLabel1,
																						  this.FileNameLabel,
																						  this.FileSizeLabel});
			this.statusStrip1.Location = new System.Drawing.Point(0, 472);
			this.statusStrip1.Name = "statusStrip1";
			this.statusStrip1.Size = new System.Drawing.Size(831, 24);
			this.statusStrip1.TabIndex = 9;
			this.statusStrip1.Text = "statusStrip1";
			// 
			// toolStripStatusLabel1
			// 
			this.toolStripStatusLabel1.Name = "toolStripStatusLabel1";
			this.toolStripStatusLabel1.Size = new System.Drawing.Size(694, 19);
			this.toolStripStatusLabel1.Spring = true;
			// 
			// FileNameLabel
			// 
			this.FileNameLabel.BorderSides = ((System.Windows.Forms.ToolStripStatusLabelBorderSides)((((System.Windows.Forms.ToolStripStatusLabelBorderSides.Left | System.Windows.Forms.ToolStripStatusLabelBorderSides.Top) 
				| System.Windows.Forms.ToolStripStatusLabelBorderSides.Right) 
				| System.Windows.Forms.ToolStripStatusLabelBorderSides.Bottom)));
			this.FileNameLabel.BorderStyle = System.Windows.Forms.Border3DStyle.SunkenOuter;
			this.FileNameLabel.Name = "FileNameLabel";
			this.FileNameLabel.Size = new System.Drawing.Size(67, 19);
			this.FileNameLabel.Text = "File Name:";
			// 
			// FileSizeLabel
			// 
			this.FileSizeLabel.BorderSides = ((System.Windows.Forms.ToolStripStatusLabelBorderSides)((((System.Windows.Forms.ToolStripStatusLabelBorderSides.Left | System.Windows.Forms.ToolStripStatusLabelBorderSides.Top) 
				| System.Windows.Forms.ToolStripStatusLabelBorderSides.Right) 
				| System.Windows.Forms.ToolStripStatusLabelBorderSides.Bottom)));
			this.FileSizeLabel.BorderStyle = System.Windows.Forms.Border3DStyle.SunkenOuter;
			this.FileSizeLabel.Name = "FileSizeLabel";
			this.FileSizeLabel.Size = new System.Drawing.Size(55, 19);
			this.FileSizeLabel.Text = "File Size:";
			// 
			// BatchInfoPanel
			// 
			this.BatchInfoPanel.AutoSize = true;
			this.BatchInfoPanel.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
			this.BatchInfoPanel.Controls.Add(this.groupBox1);
			this.BatchInfoPanel.Dock = System.Windows.Forms.DockStyle.Top;
			this.BatchInfoPanel.Location = new System.Drawing.Point(0, 27);
			this.BatchInfoPanel.Name = "BatchInfoPanel";
			this.BatchInfoPanel.Size = new System.Drawing.Size(831, 75);
			this.BatchInfoPanel.TabIndex = 0;
			// 
			// groupBox1
			// 
			this.groupBox1.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
				| System.Windows.Forms.AnchorStyles.Left) 
				| System.Windows.Forms.AnchorStyles.Right)));
			this.groupBox1.AutoSize = true;
			this.groupBox1.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
			this.groupBox1.Controls.Add(this.tableLayoutPanel1);
			this.groupBox1.Location = new System.Drawing.Point(2, -4);
			this.groupBox1.Margin = new System.Windows.Forms.Padding(2);
			this.groupBox1.Name = "groupBox1";
			this.groupBox1.Size = new System.Drawing.Size(827, 74);
			this.groupBox1.TabIndex = 1;
			this.groupBox1.TabStop = false;
			// 
			// tableLayoutPanel1
			// 
			this.tableLayoutPanel1.AutoSize = true;
			this.tableLayoutPanel1.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
			this.tableLayoutPanel1.ColumnCount = 4;
			this.tableLayoutPanel1.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.AutoSize));
			this.tableLayoutPanel1.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 150F));
			this.tableLayoutPanel1.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.AutoSize));
			this.tableLayoutPanel1.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
			this.tableLayoutPanel1.Controls.Add(this.label2, 2, 0);
			this.tableLayoutPanel1.Controls.Add(this.BatchCommentsBox, 3, 0);
			this.tableLayoutPanel1.Controls.Add(this.label1, 0, 1);
			this.tableLayoutPanel1.Controls.Add(this.BatchTypeBox, 1, 1);
			this.tableLayoutPanel1.Controls.Add(this.label3, 0, 0);
			this.tableLayoutPanel1.Controls.Add(this.DBBox, 1, 0);
			this.tableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill;
			this.tableLayoutPanel1.Location = new System.Drawing.Point(3, 17);
			this.tableLayoutPanel1.Name = "tableLayoutPanel1";
			this.tableLayoutPanel1.RowCount = 2;
			this.tableLayoutPanel1.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.AutoSize));
			this.tableLayoutPanel1.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.AutoSize));
			this.tableLayoutPanel1.Size = new System.Drawing.Size(821, 54);
			this.tableLayoutPanel1.TabIndex = 0;
			// 
			// label2
			// 
			this.label2.Anchor = System.Windows.Forms.AnchorStyles.Left;
			this.label2.AutoSize = true;
			this.label2.Location = new System.Drawing.Point(224, 7);
			this.label2.Name = "label2";
			this.label2.Size = new System.Drawing.Size(61, 13);
			this.label2.TabIndex = 2;
			this.label2.Text = "Comments:";
			// 
			// BatchCommentsBox
			// 
			this.BatchCommentsBox.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
				| System.Windows.Forms.AnchorStyles.Left) 
				| System.Windows.Forms.AnchorStyles.Right)));
			this.BatchCommentsBox.Location = new System.Drawing.Point(291, 3);
			this.BatchCommentsBox.Multiline = true;
			this.BatchCommentsBox.Name = "BatchCommentsBox";
			this.tableLayoutPanel1.SetRowSpan(this.BatchCommentsBox, 2);
			this.BatchCommentsBox.ScrollBars = System.Windows.Forms.ScrollBars.Vertical;
			this.BatchCommentsBox.Size = new System.Drawing.Size(527, 48);
			this.BatchCommentsBox.TabIndex = 3;
			this.BatchCommentsBox.TextChanged += new System.EventHandler(this.BatchCommentsBox_TextChanged);
			// 
			// label1
			// 
			this.label1.Anchor = System.Windows.Forms.AnchorStyles.Left;
			this.label1.AutoSize = true;
			this.label1.Location = new System.Drawing.Point(3, 34);
			this.label1.Name = "label1";
			this.label1.Size = new System.Drawing.Size(65, 13);
			this.label1.TabIndex = 0;
			this.label1.Text = "Batch Type:";
			// 
			// BatchTypeBox
			// 
			this.BatchTypeBox.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
				| System.Windows.Forms.AnchorStyles.Left) 
				| System.Windows.Forms.AnchorStyles.Right)));
			this.BatchTypeBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
			this.BatchTypeBox.FormattingEnabled = true;
			this.BatchTypeBox.Location = new System.Drawing.Point(74, 30);
			this.BatchTypeBox.Name = "BatchTypeBox";
			this.BatchTypeBox.Size = new System.Drawing.Size(144, 21);
			this.BatchTypeBox.TabIndex = 1;
			this.BatchTypeBox.SelectedIndexChanged += new System.EventHandler(this.BatchTypeBox_SelectedIndexChanged);
			// 
			// label3
			// 
			this.label3.Anchor = System.Windows.Forms.AnchorStyles.Left;
			this.label3.AutoSize = true;
			this.label3.Location = new System.Drawing.Point(3, 7);
			this.label3.Name = "label3";
			this.label3.Size = new System.Drawing.Size(57, 13);
			this.label3.TabIndex = 4;
			this.label3.Text = "Database:";
			// 
			// DBBox
			// 
			this.DBBox.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
				| System.Windows.Forms.AnchorStyles.Left) 
				| System.Windows.Forms.AnchorStyles.Right)));
			this.DBBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
			this.DBBox.FormattingEnabled = true;
			this.DBBox.Location = new System.Drawing.Point(74, 3);
			this.DBBox.Name = "DBBox";
			this.DBBox.Size = new System.Drawing.Size(144, 21);
			this.DBBox.TabIndex = 0;
			this.DBBox.TabStop = false;
			this.DBBox.SelectedIndexChanged += new System.EventHandler(this.DBBox_SelectedIndexChanged);
			// 
			// ImagePrintDialog
			// 
			this.ImagePrintDialog.UseEXDialog = true;
			// 
			// toolStripSeparator4
			// 
			this.toolStripSeparator4.Name = "toolStripSeparator4";
			this.toolStripSeparator4.Size = new System.Drawing.Size(6, 27);
			// 
			// ImageBox
			// 
			this.ImageBox.ContextMenuStrip = this.ImageMenu;
			this.ImageBox.Location = new System.Drawing.Point(0, 0);
			this.ImageBox.Name = "ImageBox";
			this.ImageBox.Size = new System.Drawing.Size(612, 791);
			this.ImageBox.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize;
			this.ImageBox.TabIndex = 0;
			this.ImageBox.TabStop = false;
			// 
			// SaveAndCloseBtn
			// 
			this.SaveAndCloseBtn.Image = global::VALDEZO.GALLENEX.Scanning.Properties.Resources.save;
			this.SaveAndCloseBtn.ImageTransparentColor = System.Drawing.Color.Magenta;
			this.SaveAndCloseBtn.Name = "SaveAndCloseBtn";
			this.SaveAndCloseBtn.Size = new System.Drawing.Size(96, 24);
			this.SaveAndCloseBtn.Text = "Save && Close";
			this.SaveAndCloseBtn.Click += new System.EventHandler(this.SaveAndCloseBtn_Click);
			// 
			// AcceptBtn
			// 
			this.AcceptBtn.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
																							   this.DeleteBatchBtn});
			this.AcceptBtn.Image = global::VALDEZO.GALLENEX.Scanning.Properties.Resources.check_valid;
			this.AcceptBtn.ImageTransparentColor = System.Drawing.Color.Magenta;
			this.AcceptBtn.Name = "AcceptBtn";
			this.AcceptBtn.Size = new System.Drawing.Size(109, 24);
			this.AcceptBtn.Text = "Accept Batch";
			this.AcceptBtn.ButtonClick += new System.EventHandler(this.AcceptBtn_ButtonClick);
			// 
			// DeleteBatchBtn
			// 
			this.DeleteBatchBtn.Image = global::VALDEZO.GALLENEX.Scanning.Properties.Resources.delete2;
			this.DeleteBatchBtn.Name = "DeleteBatchBtn";
			this.DeleteBatchBtn.Size = new System.Drawing.Size(140, 22);
			this.DeleteBatchBtn.Text = "Delete Batch";
			this.DeleteBatchBtn.Click += new System.EventHandler(this.DeleteBatchBtn_Click);
			// 
			// PrintBtn
			// 
			this.PrintBtn.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
			this.PrintBtn.Image = global::VALDEZO.GALLENEX.Scanning.Properties.Resources.printer;
			this.PrintBtn.ImageTransparentColor = System.Drawing.Color.Magenta;
			this.PrintBtn.Name = "PrintBtn";
			this.PrintBtn.Size = new System.Drawing.Size(23, 24);
			this.PrintBtn.Text = "Print Image";
			this.PrintBtn.Click += new System.EventHandler(this.PrintBtn_Click);
			// 
			// FitWidthBtn
			// 
			this.FitWidthBtn.Checked = true;
			this.FitWidthBtn.CheckState = System.Windows.Forms.CheckState.Checked;
			this.FitWidthBtn.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
			this.FitWidthBtn.Image = global::VALDEZO.GALLENEX.Scanning.Properties.Resources.page_width;
			this.FitWidthBtn.ImageTransparentColor = System.Drawing.Color.Magenta;
			this.FitWidthBtn.Name = "FitWidthBtn";
			this.FitWidthBtn.Size = new System.Drawing.Size(23, 24);
			this.FitWidthBtn.Text = "Fit Page Width";
			this.FitWidthBtn.Click += new System.EventHandler(this.FitWidthBtn_Click);
			// 
			// FitPageBtn
			// 
			this.FitPageBtn.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
			this.FitPageBtn.Image = global::VALDEZO.GALLENEX.Scanning.Properties.Resources.page_whole;
			this.FitPageBtn.ImageTransparentColor = System.Drawing.Color.Magenta;
			this.FitPageBtn.Name = "FitPageBtn";
			this.FitPageBtn.Size = new System.Drawing.Size(23, 24);
			this.FitPageBtn.Text = "Fit Whole Page";
			this.FitPageBtn.Click += new System.EventHandler(this.FitPageBtn_Click);
			// 
			// RotateCounterClockwiseBtn
			// 
			this.RotateCounterClockwiseBtn.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
			this.RotateCounterClockwiseBtn.Image = global::VALDEZO.GALLENEX.Scanning.Properties.Resources.Rotate2;
			this.RotateCounterClockwiseBtn.ImageTransparentColor = System.Drawing.Color.Magenta;
			this.RotateCounterClockwiseBtn.Name = "RotateCounterClockwiseBtn";
			this.RotateCounterClockwiseBtn.Size = new System.Drawing.Size(23, 24);
			this.RotateCounterClockwiseBtn.Text = "Rotate Counter Clockwise";
			this.RotateCounterClockwiseBtn.Click += new System.EventHandler(this.RotateCounterClockwiseBtn_Click);
			// 
			// RotateClockwiseBtn
			// 
			this.RotateClockwiseBtn.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
			this.RotateClockwiseBtn.Image = global::VALDEZO.GALLENEX.Scanning.Properties.Resources.Rotate;
			this.RotateClockwiseBtn.ImageTransparentColor = System.Drawing.Color.Magenta;
			this.RotateClockwiseBtn.Name = "RotateClockwiseBtn";
			this.RotateClockwiseBtn.Size = new System.Drawing.Size(23, 24);
			this.RotateClockwiseBtn.Text = "Rotate Clockwise";
			this.RotateClockwiseBtn.Click += new System.EventHandler(this.RotateClockwiseBtn_Click);
			// 
			// DeleteImageBtn
			// 
			this.DeleteImageBtn.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
			this.DeleteImageBtn.Image = global::VALDEZO.GALLENEX.Scanning.Properties.Resources.delete2;
			this.DeleteImageBtn.ImageTransparentColor = System.Drawing.Color.Magenta;
			this.DeleteImageBtn.Name = "DeleteImageBtn";
			this.DeleteImageBtn.Size = new System.Drawing.Size(23, 24);
			this.DeleteImageBtn.Text = "Delete Current Image";
			this.DeleteImageBtn.Click += new System.EventHandler(this.DeleteImageBtn_Click);
			// 
			// UndoImageDeleteBtn
			// 
			this.UndoImageDeleteBtn.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
			this.UndoImageDeleteBtn.Image = global::VALDEZO.GALLENEX.Scanning.Properties.Resources.undo;
			this.UndoImageDeleteBtn.ImageTransparentColor = System.Drawing.Color.Magenta;
			this.UndoImageDeleteBtn.Name = "UndoImageDeleteBtn";
			this.UndoImageDeleteBtn.Size = new System.Drawing.Size(23, 24);
			this.UndoImageDeleteBtn.Text = "Undo image delete";
			this.UndoImageDeleteBtn.Click += new System.EventHandler(this.UndoImageDeleteBtn_Click);
			// 
			// ScanBatchForm
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.ClientSize = new System.Drawing.Size(831, 496);
			this.Controls.Add(this.ImagePanel);
			this.Controls.Add(this.BatchImageList);
			this.Controls.Add(this.statusStrip1);
			this.Controls.Add(this.BatchInfoPanel);
			this.Controls.Add(this.toolStrip1);
			this.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((System.Byte)(0)));
			this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
			this.KeyPreview = true;
			this.Name = "ScanBatchForm";
			this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
			this.Text = "ScanBatchForm";
			this.toolStrip1.ResumeLayout(false);
			this.toolStrip1.PerformLayout();
			this.ImagePanel.ResumeLayout(false);
			this.ImagePanel.PerformLayout();
			this.ImageMenu.ResumeLayout(false);
			this.statusStrip1.ResumeLayout(false);
			this.statusStrip1.PerformLayout();
			this.BatchInfoPanel.ResumeLayout(false);
			this.BatchInfoPanel.PerformLayout();
			this.groupBox1.ResumeLayout(false);
			this.groupBox1.PerformLayout();
			this.tableLayoutPanel1.ResumeLayout(false);
			this.tableLayoutPanel1.PerformLayout();
			((System.ComponentModel.ISupportInitialize)(this.ImageBox)).EndInit();
			this.ResumeLayout(false);
			this.PerformLayout();
		}
		#endregion
		#endregion

		#region Nested Classes

		/// <summary>
		/// Zoom modes shared by the toolbar and image sizing. FitWidth is the starting mode.
		/// </summary>
		private enum ZoomViews { FitWidth, FitPage, Custom }

		#endregion Nested Classes
}
}
