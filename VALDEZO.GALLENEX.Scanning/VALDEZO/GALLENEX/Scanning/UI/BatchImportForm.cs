using System;
using System.Collections.Generic;
using System.Linq;
using System.ComponentModel;
using System.Drawing;
using System.Threading;
using System.IO;
using System.Windows.Forms;

using ELBEFEN.Dravimex.Logging;
using ELBEFEN.Dravimex.Config;
using ELBEFEN.Dravimex.Config.ObjectModel;
using ELBEFEN.Dravimex.Coms.ObjectModel;
using ELBEFEN.Dravimex.Core2.Data;

using VALDEZO.GALLENEX.Scanning.Common;
using VALDEZO.GALLENEX.Scanning.Objects;
using VALDEZO.GALLENEX.Scanning.Pdf;
using VALDEZO.GALLENEX.Scanning.Settings;
using VALDEZO.GALLENEX.Scanning.UI.Common;
using ELBEFEN.Dravimex.Tools.Zip;

namespace VALDEZO.GALLENEX.Scanning.UI
{
	public partial class BatchImportForm : Form
	{
		#region Definitions

		private class FolderImportInfo
		{
			public System.IO.DirectoryInfo ImportFolderInfo;
			public bool ImportSubFolders;
            public bool ImportPdfFiles;
            public bool ImportZipFiles;

			public FolderImportInfo(DirectoryInfo importFolderInfo, bool importSubFolders, bool importPdfFiles, bool importZipFiles)
			{
				this.ImportFolderInfo = importFolderInfo;
				this.ImportSubFolders = importSubFolders;
                this.ImportPdfFiles = importPdfFiles;
                this.ImportZipFiles = importZipFiles;
			}

			public FolderImportInfo(DirectoryInfo importFolderInfo, FolderImportInfo infoTemplate)
				: this(importFolderInfo, infoTemplate.ImportSubFolders, infoTemplate.ImportPdfFiles, infoTemplate.ImportZipFiles)
			{
			}

			public FolderImportInfo(DirectoryInfo importFolderInfo, bool importSubFolders, FolderImportInfo infoTemplate)
				: this(importFolderInfo, importSubFolders, infoTemplate.ImportPdfFiles, infoTemplate.ImportZipFiles)
			{
			}
		}
        private class SingleFileImportInfo
        {
            public System.IO.FileInfo ImportFileInfo;

            public SingleFileImportInfo(FileInfo importFileInfo)
            {
                this.ImportFileInfo = importFileInfo;
            }
        }

		// this is only a delegate for backgrounded worker threads that need to call methods to update UI objects
		// worker treads cannot directly update UI objects, so the call must be "marshalled" (using BeginInvoke()) to run in the UI thread
		private delegate void SetProcessingTextHandler(string text);
		private delegate void SetProcessingStatusHandler(int current, int max);
		private delegate void ImportFinishedHandler();
		#endregion

		#region Private Members
		private bool _importing;
		private bool _closeOnImportStop;
		/// <summary>
		/// An int rather than a bool, so that Interlocked.Exchange can be used on it (1 = canceled,
		/// 0 = not).
		/// </summary>
		private int _canceled;
		private Exception _processingException; // exceptions that escape the background processing thread must be rethrown by UI thread
		private int _imagesImported;
		private GALLENEXDatabase _database;
		private ScanBatch _newBatch;
		private bool _loaded;
		private WaitCounter _waitCounter;
		#endregion

		/// <summary>
		///	for designer support
		/// </summary>
		private BatchImportForm()
		{
			InitializeComponent();

			// populate UI controls that we know this form's instance properties
			foreach (ScanBatchType batchType in ScanBatchTypes.All)
			{
				this.BatchTypeBox.Items.Add(batchType);
			}

			SetUIState();

			// Layout and CheckedChanged handlers test this flag, so they do nothing while
			// InitializeComponent is still raising events.
			_loaded = true; // do after initcomponent and fields are naffed by designer			
		}

		/// <summary>
		/// This is the only form used to initialize a BatchImportForm
		/// </summary>
		/// <param name="database">File DB to import into</param>
		public BatchImportForm(GALLENEXDatabase database)
			: this()
		{
			_database = database;
		}
		
		protected override void OnLoad(EventArgs e)
		{
			base.OnLoad(e);
			ResizeForm();
		}

		protected override void OnClosing(CancelEventArgs e)
		{
			base.OnClosing(e);

			// if processing, make sure user understands
			if (_importing)
			{
				// Closing is always refused while importing. When the user confirms, the worker's
				// ImportFinished sets DialogResult.Cancel once it stops, and that closes the
				// dialog.
				e.Cancel = true;
				// If a cancel is already pending, the user is not prompted again.
				if (this.Canceled || this.PromptForCancel())
				{
					_closeOnImportStop = true; // signal import thread to close once cancel is done
				}
			}
		}

		// convenience method for displaying error messages to user
		private void ShowError(Exception ex)
		{
			try
			{
				// Failures while showing the message are ignored, so error reporting inside catch
				// and finally paths cannot throw.
				MessageBox.Show(this, ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
			}
			catch
			{
			}
		}

		// shows the wait state while the returned object is not disposed
		protected IDisposable BeginWait()
		{
			// The counter is created on first use and shared by all later BeginWait calls.
			if (_waitCounter == null)
			{
				_waitCounter = new WaitCounter(this);
			}
			return _waitCounter.BeginWait();
		}

		#region Public Properties
		public ScanBatch Batch
		{
			get { return _newBatch; }
		}
		#endregion

		#region UI controls events and supporting methods
		// add folder to images source list box
		private void BrowseBtn_Click(object sender, EventArgs e)
		{
			try
			{
				if (ImageFolderBrowserDialog.ShowDialog(this) == DialogResult.OK)
				{
					ImageSourceDirectoryBox.Text = ImageFolderBrowserDialog.SelectedPath;
				}
			}
			catch (Exception ex)
			{
				this.ShowError(ex);
			}
		}

		private bool Canceled
		{
			// Writes go through Interlocked, because the worker thread reads this flag while the
			// UI thread sets it.
			get { return _canceled == 1; }
			set
			{
				if (value)
				{
					Interlocked.Exchange(ref _canceled, 1);
				}
				else
				{
					Interlocked.Exchange(ref _canceled, 0);
				}
			}
		}

		private void ImportBtn_Click(object sender, EventArgs e)
		{
			try
			{
				if (!_importing)
				{
					if (!(BatchTypeBox.SelectedItem is ScanBatchType))
					{
						BatchTypeBox.Focus();
						throw new ApplicationException("You must select the type of batch to create.");
					}

				    if (ImportFolderOption.Checked)
				    {
				        if (string.IsNullOrEmpty(ImageSourceDirectoryBox.Text))
				        {
				            ImageSourceDirectoryBox.Focus();
				            throw new ApplicationException(
				                "You must enter the folder location of the images to import.");
				        }

				        DirectoryInfo importFolderInfo = new DirectoryInfo(ImageSourceDirectoryBox.Text);
				        if (!importFolderInfo.Exists)
				        {
				            ImageSourceDirectoryBox.Focus();
				            throw new ApplicationException(
				                "The folder location you have specified to import from does not exist.");
				        }

				        StartFolderImport(BatchTypeBox.SelectedItem as ScanBatchType,
				                          new FolderImportInfo(importFolderInfo, ImportSubFoldersBox.Checked,
				                                               ImportPDFBox.Checked, ImportZipsBox.Checked));
				    }
				    else
				    {
				        if (string.IsNullOrEmpty(SingleFileBox.Text))
				        {
				            SingleFileBox.Focus();
				            throw new ApplicationException(
				                "You must enter the single file location of the item to import.");
				        }

				        var importFileInfo = new FileInfo(SingleFileBox.Text);
				        if (!importFileInfo.Exists)
				        {
				            SingleFileBox.Focus();
				            throw new ApplicationException(
				                "The file you have specified to import does not exist.");
				        }

				        StartSingleFileImport(BatchTypeBox.SelectedItem as ScanBatchType, 
				                              new SingleFileImportInfo(importFileInfo));
				    }

				}
                else if (!Canceled)
                {
                    // Once a cancel is pending, further clicks do nothing. The button is disabled
                    // anyway until SetUIState re-enables it on finish.
                    this.PromptForCancel();
                }
			}
			catch (Exception ex)
			{
				this.ShowError(ex);
			}
		}

		// returns true if user selects 'yes' to cancel import
		private bool PromptForCancel()
		{
			if (MessageBox.Show(
				this,
				"Are you sure you want to cancel the import?" + System.Environment.NewLine + System.Environment.NewLine + "Click 'Yes' to cancel.",
				"Cancel?",
				MessageBoxButtons.YesNo,
				MessageBoxIcon.Question
				) == DialogResult.Yes)
			{
				this.Canceled = true;
				// Disabled until the import stops. SetUIState re-enables the button when
				// _importing goes back to false.
				ImportBtn.Enabled = false;
				return true;
			}
			else
			{
				return false;
			}
		}

		// preps and starts import of the batch based on the specified Folder configuration
		private void StartFolderImport(ScanBatchType batchType, FolderImportInfo info)
		{
			// create the batch record
            ScanBatch newBatch = ScanBatches.Create(_database, batchType );
			_newBatch = newBatch;

			// reset processing state values
			_imagesImported = 0;
			// The flag is reset before the worker is queued, so a cancel from an earlier run
			// cannot stop this one at its first check.
			this.Canceled = false;
			_processingException = null;

			// queue background thread for import
			if (!ThreadPool.QueueUserWorkItem(new WaitCallback(this.StartFolderImportBackground), info))
			{
				// async import method failed to start for some unknown reason, throw an error
				throw new InvalidOperationException();
			}

			// we successfully "cashed the check" to do the background import, so switch the UI state to "importing" mode
			_importing = true;
			// Setting _importing after queueing still comes before ImportFinished, because the
			// worker reaches it only through BeginInvoke, which runs after this click handler
			// returns.
			SetUIState();
			ResizeForm();
		}		

        private void StartSingleFileImport(ScanBatchType batchType, SingleFileImportInfo info)
        {
            // create the batch record
            var newBatch = ScanBatches.Create(_database, batchType);
            _newBatch = newBatch;

            // reset processing state values
            _imagesImported = 0;
            Canceled = false;
            _processingException = null;

            // queue background thread for import
            if (! ThreadPool.QueueUserWorkItem(StartSingleFileImportBackground, info))
            {
                // async import method failed to start for some unknown reason, throw an error
                throw new InvalidOperationException();
            }

            // we successfully "cashed the check" to do the background import, so switch the UI state to "importing" mode
            _importing = true;
            SetUIState();
            ResizeForm();
        }		

        private void ImportFinished()
        {
            // to call back from from backgrounded thread on success, the "finishing" code must be "marshalled" to the UI thread
            if (this.InvokeRequired)
            {
                // call ImportFinished() again, but from the correct thread
                this.BeginInvoke(new ImportFinishedHandler(this.ImportFinished));
                // BeginInvoke queues this call on the UI thread and returns at once, so the worker
                // thread finishes without waiting for the UI.
                return;
            }

            try
            {
                // The import has stopped. Cleared before DialogResult is set below, because Mono
                // raises the closing events from that setter and OnClosing refuses while importing.
                _importing = false;

                // if import stopped because it was canceled, close the import form
                if (this.Canceled)
                {
                    if (_closeOnImportStop)
                    {
                        this.DialogResult = DialogResult.Cancel;
                    }
                    // The finally block below still clears _importing and restores the input UI.
                    return; // don't continue to set success DialogResult
                }

                // if import stopped because of an occurred exception, re-throw the exception so the following catch block can present info to user
                if (_processingException != null)
                {
                    throw _processingException;
                }

                // cannot succeed an import without adding any files
                if (_imagesImported == 0)
                {
                    // The batch created at the start is left without the ready status when nothing
                    // was imported.
                    throw new ApplicationException("No images were found.");
                }            

                // specified images were successfully imported, 
                // set the batch status to ready
                using (this.BeginWait())
                {
                    _newBatch.Status = ScanBatch.Statuses.ReadyStatus;
                    ScanBatches.Save(_newBatch);
                    // Reload so that the Batch property hands back the saved record rather than
                    // the edited instance.
                    _newBatch = ScanBatches.LoadBatch(_database, _newBatch.ID.Value);
                }
                this.DialogResult = DialogResult.OK;
            }
            catch (Exception ex)
            {
                this.ShowError(ex);
            }
            finally
            {
                _importing = false;
                SetUIState();
                ResizeForm();
            }
        }

	    private void FinalizeImageBatchFiles()
	    {
            // prep batch image directory
            string imageDir = ScanBatches.GetBatchImageDirectory(AppConfig.Get(), _newBatch);

            // first, expand any multi-image tiff files
            this.SetProcessingText("Looking for multi-page TIFF files...");
            int index = 0;
            // This list is taken once, before expansion, so page files written by
            // ExpandMultipageImage during the loop are not visited again.
            string[] files = System.IO.Directory.GetFiles(imageDir);
            foreach (string file in files)
            {
                // update processing marquee progress
                this.SetProcessingStatus(index + 1, files.Length);

                if (Globals.IsTiffFile(file))
                {
                    // update processing text
                    this.SetProcessingText(string.Format("Processing TIFF file {0}", Path.GetFileName(file)));

                    // expand the file if need be
                    try
                    {
                        Globals.MultipageImageExpansionInfo expansion = Globals.ExpandMultipageImage(file);
                        if (expansion.ImageExpanded)
                        {
                            // Subtract one because the multi-page file was already counted once
                            // when it was copied in. For example, a 5-page TIFF counted as 1 that
                            // expands into 5 files adds 4, for a total of 5.
                            this._imagesImported += expansion.ExpandedImageFileNames.Count - 1;
                        }
                    }
                    catch
                    {
                    }
                }
                index++;
            }

	        // next, convert any imaged files that are not already compressed into JPEG
            if (AppConfig.Get().ConvertImportedImagesToJpeg)
            {
                this.SetProcessingText("Converting files to JPEG format...");
                index = 0;
                // Re-read the directory, because TIFF expansion above has changed its contents and
                // these pages must be considered for conversion too.
                files = System.IO.Directory.GetFiles(imageDir);
                foreach (string file in files)
                {
                    // update processing marquee progress
                    this.SetProcessingStatus(index + 1, files.Length);
                        
                    // If the conversion throws, the delete is skipped and the original file stays
                    // in the batch folder.
                    if (!Globals.IsCompressedFile(file))
                    {
                        // update processing text
                        this.SetProcessingText(string.Format("Processing non-JPEG file {0}", Path.GetFileName(file)));


                        // Conversion will perform causing file to be locked for processing causing convert to fail
                        // on SaveAs and yield an un-catchable exception
                        try
                        {
                            // convert to a jpeg image
                            Globals.ConvertFileToJpeg(file, AppConfig.Get().JpegCompressionLevel);
                            // and delete the file, since just converting it doesn't actually remove the unspecifically opened source file
                            System.IO.File.Delete(file);
                        }
                        catch { }
                    }
                    index++;
                }
            }
	    }

        private void StartSingleFileImportBackground(object state)
        {
            try
            {
                var importFileInfo = (SingleFileImportInfo) state;
                
                // A marquee is used because the number of pages or entries in the file is unknown
                // until it is opened.
                SetProcessingStatusMarquee();

                SetProcessingText("Analyzing import file...");
                // Both PDF and ZIP handling are forced on here, whatever the folder checkboxes
                // say. There is no per-file catch on this path, so any failure ends the import and
                // is reported as an error.
                ImportAFile(importFileInfo.ImportFileInfo, true, true, AppConfig.Get());

                SetProcessingText("Finalizing image batch...");
                FinalizeImageBatchFiles();
            }
            // propagate non-cancel exceptions back to UI thread so it can display proper message to user
            catch (Exception ex)
            {
                // Both real errors and cancellation end up here. ImportFinished tells them apart
                // by the Canceled flag.
                _processingException = ex;
            }
            finally
            {
                try
                {
                    // ImportFinished runs even after a failure, so the form always leaves the
                    // importing state. A failure to marshal is swallowed so it does not escape the
                    // thread-pool thread.
                    this.ImportFinished();
                }
                catch
                {
                }
            }
        }

		private void StartFolderImportBackground(object state)
		{
			try
			{
				FolderImportInfo info = (FolderImportInfo)state;

				// import files
				SetProcessingText("Analyzing import directory...");
				ImportFromFolder(info, "Importing image files...");

			    SetProcessingText("Finalizing image batch...");
			    FinalizeImageBatchFiles();
			}
			// propagate non-cancel exceptions back to UI thread so it can display proper message to user
			catch (Exception ex)
			{
				_processingException = ex;
			}
			finally
			{
				try
				{
					this.ImportFinished();
				}
				catch
				{
				}
			}
		}

		// process import and copy files from the specified folder
		private void ImportFromFolder(FolderImportInfo info, string statusText)
		{
			List<FileInfo> imageFilesToImport = new List<FileInfo>();

			// find image files to import
			this.FindImageFiles(info, imageFilesToImport);

			// compress and copy to batch
			if (imageFilesToImport.Count > 0)
			{
				// set the status text, if it was specified
				if (! string.IsNullOrEmpty(statusText))
				{
					this.SetProcessingText(statusText);
				}

			    AppConfig config = AppConfig.Get();

				// sort files alpha
				int index = 0;
				// Files are imported in full-path order, so files in subfolders interleave with
				// the parent's files by path name.
				imageFilesToImport.Sort(CompareFileInfo);
				while (index < imageFilesToImport.Count)
				{
					// update processing marquee progress
					this.SetProcessingStatus(index + 1, imageFilesToImport.Count);

					// process file
					FileInfo importFile = (FileInfo) imageFilesToImport[index];

					try
					{
						// A failing file is skipped and not counted, because the counter only
						// rises after its copy succeeds. The rest of the list still imports.
						ImportAFile(importFile, info.ImportPdfFiles, info.ImportZipFiles, config);
					}
					catch
					{
					}
					
					// check for cancellation
					if (this.Canceled)
					{
						// A cancel raised inside a nested ZIP import is swallowed by the per-file
						// catch above, so the flag is checked again here. The thrown exception
						// lands in _processingException, but ImportFinished checks Canceled first,
						// so no error is shown.
						throw new InvalidOperationException(); // cancel processing by pushing 'exception' out of loop with exception code
					}
					index++;
				}
			}
		}

		private void ImportAFile(FileInfo importFile, bool importPdfFiles, bool importZipFiles, AppConfig config)
		{
            if (importZipFiles && (importFile.Extension.ToLower() == ".zip"))
            {
                SetProcessingText("Importing zip file contents...");
                SetProcessingStatusMarquee();

                using (ZipSession zipSession = new ZipSession(importFile.FullName))
                {
                    zipSession.ExtractAll();
                    // ZIP contents are always searched with subfolders. The null status text keeps
                    // the text set above, and the nested loop drives the progress bar with the
                    // extracted file count.
                    ImportFromFolder(
                        new FolderImportInfo(new DirectoryInfo(zipSession.ExtractFolder), true, importPdfFiles, importZipFiles),
                        null);
                }
            }
            else if (importPdfFiles && (importFile.Extension.ToLower() == ".pdf"))
            {
                SetProcessingText("Importing PDF file contents...");
                SetProcessingStatusMarquee();

                using (PdfConversionSession pdfSession = new PdfConversionSession(AppConfig.Get().PdfConversionSettings, importFile.FullName))
                {
                    pdfSession.StatusText += new PdfConversionSession.TextEventHandler(pdfSession_StatusText);
                    int dummyCounter = 0;
                    foreach (String pdfPageFile in pdfSession.DoConversion())
                    {
                        // Restores the import text over whatever the StatusText handler last
                        // showed during conversion. This happens only once, on the first page.
                        if (dummyCounter == 0)
                            SetProcessingText("Importing PDF file contents...");

                        // Each page is named from the PDF's base name plus the page file's
                        // extension, numbered from 1. Copy does not overwrite, so an existing
                        // target throws.
                        File.Copy(pdfPageFile,
                                ScanBatches.CreateImageFilePath(
                                config,
                                _newBatch,
                                Path.GetFileNameWithoutExtension(importFile.Name) + Path.GetExtension(pdfPageFile),
                                true,
                                dummyCounter+1),
                                false);
                        _imagesImported++;
                        dummyCounter++;
                    }
                }
            }
            else if (ScanBatches.IsImageFile(importFile.FullName))
			{
				// non-zip file, but recognized as an image file, import the image into the import batch
                File.Copy(importFile.FullName, ScanBatches.CreateImageFilePath(config, _newBatch, importFile.Name), false);
				_imagesImported++;
			}
		}

        void pdfSession_StatusText(object sender, PdfConversionSession.TextEventArgs e)
        {
            this.SetProcessingText("Processing PDF File: " + e.Text);
        }

		// simple FileInfo comparison that sorts based on full path of FileInfo
		private int CompareFileInfo(FileInfo info1, FileInfo info2)
		{
			// string.CompareTo is culture-sensitive, so the order follows the current culture's
			// rules rather than ordinal order.
			return info1.FullName.CompareTo(info2.FullName);
		}

		// recursively process folders from a given path, set collection of FileInfo objects for each image file found
		private void FindImageFiles(FolderImportInfo info, List<FileInfo> imageFilesToImport)
		{
			// find image files in folder
			foreach (FileInfo f in info.ImportFolderInfo.GetFiles())
			{
				string extensionLow = f.Extension.ToLower();
			    // PDF and ZIP are checked before the image list, so they are collected only when
			    // their option is on. Otherwise a .pdf or .zip is kept only if it appears in
			    // ValidImageExtensions.
			    if (info.ImportPdfFiles && (extensionLow == ".pdf"))
			    {
			        imageFilesToImport.Add(f);
			    }
                else if (info.ImportZipFiles && (extensionLow == ".zip"))
                {
                    imageFilesToImport.Add(f);
                }
			    else
			    {
			        // The extension is compared lowercased and with its dot, such as ".tif". An
			        // entry written in upper case would never match.
			        foreach (string validImageExtension in ScanBatches.ValidImageExtensions)
			        {
			            if (extensionLow == validImageExtension)
			            {
                            imageFilesToImport.Add(f);
                            break;
			            }
			        }
			    }
			}

			// check for cancellation
			if (this.Canceled)
			{
				throw new InvalidOperationException(); // cancel processing by pushing 'exception' out of loop with exception code
			}

			// if specified, recurse to sub-folders and import as well
			if (info.ImportSubFolders)
			{
				foreach (DirectoryInfo folderInfo in info.ImportFolderInfo.GetDirectories())
				{
					// The child folder inherits the PDF, ZIP and subfolder flags from its parent.
					this.FindImageFiles(new FolderImportInfo(folderInfo, info), imageFilesToImport);
				}
			}
		}

		private void SetProcessingText(string text)
		{
			// if we're not in the UI thread, call SetText again, but with a BeginInvoke() call
			if (this.InvokeRequired)
			{
				this.BeginInvoke(new SetProcessingTextHandler(this.SetProcessingText), new object[] { text });
				return;
			}

			// in the UI thread, just set the control's text and display visibility
			ProcessingStatusLabel.Text = text;
			ProcessingStatusLabel.Visible = true;
		}

		private void SetProcessingStatusMarquee()
		{
			// (-1, -1) is the marquee signal for SetProcessingStatus, used where the total count
			// is not known yet.
			this.SetProcessingStatus(-1, -1);
		}

		private void SetProcessingStatus(int current, int max)
		{
			// if we're not in the UI thread, call SetText again, but with a BeginInvoke() call
			if (this.InvokeRequired)
			{
				this.BeginInvoke(new SetProcessingStatusHandler(this.SetProcessingStatus), new object[] { current, max });
				return;
			}

			// Any range error from the progress bar is swallowed, so a bad current/max pair only
			// leaves the bar unchanged.
			try
			{
				// if (-1, -1), show marquee progress (unknown length of data)
				if ((current == -1) && (max == -1))
				{
					// if progress bar isn't setup for marquee, set up marquee progress bar
					if (ProgressBar.Style != ProgressBarStyle.Marquee)
					{
						ProgressBar.Style = ProgressBarStyle.Marquee;
					}

					ProgressBar.Visible = true;
				}
				else // show progress bar for discrete current/total processing
				{
					// if progress bar isn't setup for blocks, set up block progress bar
					if (ProgressBar.Style != ProgressBarStyle.Blocks)
					{
						ProgressBar.Style = ProgressBarStyle.Blocks;
					}

					// set max to new value if it differs from progress bar range
					if (max != ProgressBar.Maximum)
					{
						ProgressBar.Maximum = max;
					}

					// set progress bar value
					ProgressBar.Value = current;

					ProgressBar.Visible = true;
				}
			}
			catch
			{
			}
		}

		private void MainPanel_Layout(object sender, LayoutEventArgs e)
		{
			try			
			{
				if (_loaded)
				{
					ResizeForm();
				}
			}
			catch
			{
			}
		}

		/// <summary>
		/// Show either input form but no results, or the results form but no input
		/// </summary>
		private void SetUIState()
		{
			// if importing, set button text to indicate action of cancel and disable most other UI
			if (_importing)
			{
				ImportBtn.Text = "Cancel Import";
			}
			else // if not processing, set button text to indicate start of import and enable all ui
			{
				ImportBtn.Text = "Start Import";
				ImportBtn.Enabled = true;
				ProcessingStatusLabel.Visible = false;
				ProgressBar.Visible = false;
			}

			// set enabled attribute of all form objects to controllable
			BatchTypeBox.Enabled = ! _importing;

			ImportFolderOption.Enabled = !_importing;
			ImportSingleFileOption.Enabled = !_importing;

			ImageSourceDirectoryBox.Enabled = ImportFolderOption.Checked && !_importing;
			BrowseBtn.Enabled = ImportFolderOption.Checked && !_importing;
			ImportSubFoldersBox.Enabled = ImportFolderOption.Checked && !_importing;
            // PDF import is offered only when the configured converter executable path is valid.
            ImportPDFBox.Enabled = ImportFolderOption.Checked && !_importing && AppConfig.Get().PdfConversionSettings.IsPathToGSExecutableValid;
		    ImportZipsBox.Enabled = ImportFolderOption.Checked && !_importing;

            SingleFileBox.Enabled = ImportSingleFileOption.Checked && !_importing;
            BrowseSingleFileBtn.Enabled = ImportSingleFileOption.Checked && !_importing;
		}

		/// <summary>
		/// Set the form's appropriate size for the current UI mode (input/processing/results)
		/// </summary>
		private void ResizeForm()
		{
			// for non-results/input modes, shrink bottom padding
			if (_importing)
			{
				// While importing, the form shows everything down to the progress bar. When idle,
				// it is cut off just below the import button.
				this.ClientSize = new Size(
					this.ClientSize.Width,
					MainPanel.Bottom + 15
					);
			}
			else
			{
				this.ClientSize = new Size(
					this.ClientSize.Width,
					MainPanel.Top + StartPanel.Top + ImportBtn.Bottom + 15
					);
			}
		}

		protected override void OnKeyDown(KeyEventArgs e)
		{
			try
			{
				// if escape pressed, cancel
				if (e.KeyData == Keys.Escape)
				{
					// Close goes through OnClosing, so Escape during an import asks for
					// confirmation instead of closing. KeyPreview lets the form see the key before
					// the focused control does.
					e.Handled = true;
					this.Close();
				}
				base.OnKeyDown(e);
			}
			catch (Exception ex)
			{
				this.ShowError(ex);
			}
		}

        private void BrowseSingleFileBtn_Click(object sender, EventArgs e)
        {
            try
            {
                if (SingleFileSelectionDialog.ShowDialog(this) == DialogResult.OK)
                {
                    SingleFileBox.Text = SingleFileSelectionDialog.FileName;
                }
            }
            catch (Exception ex)
            {
                ShowError(ex);
            }
        }

        private void ImportFolderOption_CheckedChanged(object sender, EventArgs e)
        {
            if (_loaded)
            {
                SetUIState();
            }
        }

        private void ImportSingleFileOption_CheckedChanged(object sender, EventArgs e)
        {
            if (_loaded)
            {
                SetUIState();
            }
        }
		#endregion
	}
}
