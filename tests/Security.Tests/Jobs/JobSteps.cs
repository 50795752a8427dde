/*
 * Runs the scanning program's jobs end to end, one public method per job. A job first sets up
 * state through Env: registrations in the program's settings, batches and page files under the
 * base directory, and sometimes a running server. Most jobs then open the main window or a form,
 * fill in its controls and call its handlers as a user would. The answers to dialogs and message
 * boxes are set up before the click that raises them. Each job ends by checking what the program
 * left behind: the settings file reread from disk, batch files and image folders, and the number
 * of matching lines in the server's console log.
 */
extern alias logging;
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.Drawing.Printing;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using Atalasoft.Twain;
using logging::ELBEFEN.Dravimex.Logging.UI;
using VALDEZO.GALLENEX.Scanning;
using VALDEZO.GALLENEX.Scanning.Common;
using VALDEZO.GALLENEX.Scanning.Objects;
using VALDEZO.GALLENEX.Scanning.Service;
using VALDEZO.GALLENEX.Scanning.Settings;
using VALDEZO.GALLENEX.Scanning.UI;
using Xunit;

namespace Security.Tests.Jobs
{
    /// <summary>
    /// The jobs of the scanning program, each run in a program folder of its own (ProgramDomain) on
    /// its UI thread, through the program's windows and their handlers, against the stand-in server
    /// and scanner.
    /// </summary>
    public static class JobSteps
    {
        /// <summary>
        /// Registers by key twice, first with a wrong key and then with the right one, which adds
        /// Clinic. It then logs in as admin to add Billing and removes Clinic through its menu.
        /// Finally it rereads the saved settings and expects Billing alone.
        /// </summary>
        public static void RegisterDatabases(int port)
        {
            Env.StartServer(port);
            using (var form = new DatabaseRegistrationForm())
            {
                form.Show();
                // Stays null until the error prompt's text is captured, and the wait below depends
                // on that, so the retry cannot start before the refusal has arrived.
                string refusal = null;
                Ui.OnDialog<AddDatabasesForm>(add =>
                {
                    // A wrong key gets the server's refusal, then the right one registers.
                    Ui.Get<MaskedTextBox>(add, "RegKeyBox").Text = "ZZZZ-ZZZZ-ZZZZ";
                    // The unencrypted-URL warning comes up on each Next click, so it is answered
                    // again before the retry with the right key.
                    Ui.Answer("Un-Encrypted Url Warning", DialogResult.OK);
                    Ui.Answer("Error", DialogResult.OK, text => refusal = text);
                    Ui.Click(add, "NextBtn_Click");
                    // The job waits for the refusal text and also for the form's Waiting flag to
                    // clear, so the second Next click is made only after the first server call has
                    // finished.
                    Ui.Pump(() => refusal != null && !Ui.Get<bool>(add, "Waiting"), "the refusal");
                    Ui.Get<MaskedTextBox>(add, "RegKeyBox").Text = Env.Key;
                    Ui.Answer("Un-Encrypted Url Warning", DialogResult.OK);
                    Ui.Click(add, "NextBtn_Click");
                });
                Ui.Call(form, "RegisterDBLink_LinkClicked", null, null);
                // The accounts file written by Env ties the right key to Clinic alone, so after
                // the retry exactly one registration exists.
                Assert.Equal("The registration key is not valid.", refusal);
                Assert.Equal(new[] { "Clinic" }, AppConfig.Get().RegisteredDatabases.Select(l => l.Database.Name));

                Ui.OnDialog<AddDatabasesForm>(add =>
                {
                    // An administrator picks Billing from the server's list; Clinic is there already.
                    Ui.Get<RadioButton>(add, "AdminUserOption").Checked = true;
                    // That accounts file gives the admin user, password admin, both Clinic and
                    // Billing.
                    Ui.Get<TextBox>(add, "UserNameBox").Text = "admin";
                    Ui.Get<TextBox>(add, "PasswordBox").Text = "admin";
                    Ui.Answer("Un-Encrypted Url Warning", DialogResult.OK);
                    Ui.Click(add, "NextBtn_Click");
                    // The form's step, read as text, becomes Step2 once the server has returned
                    // the user's databases.
                    Ui.Pump(() => Ui.Get<object>(add, "Step").ToString() == "Step2", "the server's databases");
                    Assert.True(Ui.Get<LoginInfoListView>(add, "SelectedLoginsList").Visible);
                    ListView list = Ui.Get<ListView>(Ui.Get<LoginInfoListView>(add, "SelectedLoginsList"), "List");
                    Assert.Equal(new[] { "Clinic", "Billing" }, list.Items.Cast<ListViewItem>().Select(i => i.Text));
                    // Clinic, already registered through the key, comes back checked, so only
                    // Billing has to be ticked.
                    Assert.True(list.Items[0].Checked);
                    list.Items[1].Checked = true;
                    Ui.Click(add, "NextBtn_Click");
                });
                Ui.Call(form, "RegisterDBLink_LinkClicked", null, null);

                // Remove a registration (right-click on it).
                LoginInfo clinic = AppConfig.Get().RegisteredDatabases.First(l => l.Database.Name == "Clinic");
                // The remove handler takes its target from the menu's Tag, which a right-click
                // would set, so the Tag is filled in here.
                Ui.Get<ContextMenuStrip>(form, "LoginInfoMenu").Tag = clinic;
                Ui.Answer("Remove?", DialogResult.OK);
                Ui.Click(form, "RemoveLoginMenuItem_Click");
                // Billing is the one registration left in the list.
                Assert.Single(Ui.Get<LoginInfoListView>(form, "LoginInfoList").Logins);
            }

            // What a restart reads.
            AppConfig saved = Core.OpenSettingFile<AppConfig>("AppConfig");
            // Exactly one registration must survive on disk. It must be Billing, it must have a
            // non-empty login key, and it must be the selected database.
            LoginInfo billing = Assert.Single(saved.RegisteredDatabases);
            Assert.Equal("Billing", billing.Database.Name);
            Assert.False(string.IsNullOrEmpty(billing.LoginKey));
            Assert.Equal("Billing", saved.SelectedDatabase.Database.Name);
        }

        public static void ChooseDatabaseAndScanner(int port)
        {
            // Both registrations are made without a server; choosing a database and a scanner
            // needs none.
            Env.Registered("Clinic");
            Env.Registered("Billing");
            MainForm main = Env.OpenMainForm();

            // The database menu items begin with the database name, so StartsWith finds Billing;
            // the drop-down button afterwards shows the name alone.
            ToolStripItem billing = Ui.Get<ContextMenuStrip>(main, "DBContextMenu").Items.Cast<ToolStripItem>().First(i => i.Text.StartsWith("Billing"));
            Ui.Click(main, "dbItem_Click", billing);
            Assert.Equal("Billing", AppConfig.Get().SelectedDatabase.Database.Name);
            Assert.Equal("Billing", Ui.Get<ToolStripDropDownButton>(main, "DBDropDownBtn").Text);

            // The first item in the scanner list is Folder Scanner, and choosing it is written to
            // the settings file at once.
            Ui.Click(main, "SelectScannerItem_Click", Ui.Get<ToolStripDropDownButton>(main, "ScannersDropDownBtn").DropDownItems[0]);
            Assert.Equal("Folder Scanner", Core.OpenSettingFile<AppConfig>("AppConfig").SelectedDeviceName);

            // The scanner's own dialog; its settings are kept per scanner and loaded into it.
            Ui.OnDialog<Form>(dialog =>
            {
                // The scanner's dialog is recognised by its type name. Its single NumericUpDown is
                // set to 300, the resolution checked further down.
                Assert.Equal("SettingsDialog", dialog.GetType().Name);
                dialog.Controls.OfType<NumericUpDown>().Single().Value = 300;
                dialog.DialogResult = DialogResult.OK;
            });
            Ui.Click(main, "ScannerSettingsBtn_ButtonClick");
            // Confirming the dialog writes a settings file for that scanner under Scanners, named
            // after the device.
            Assert.True(File.Exists(Path.Combine(Env.Base, "Scanners", "SCN-Folder Scanner.cfg")));
            // A new device is opened here, outside the main window. It reads 300 only if
            // ScannerSettings.Get loads the saved file into it.
            Device device = new Acquisition().Devices[0];
            device.Open();
            ScannerSettings.Get(device);
            Assert.Equal(300f, device.Resolution.X);

            // Turns on JPEG conversion of scanned images at level 60; the value is read back from
            // the settings file below.
            Ui.OnDialog<CompressionSettingsForm>(dialog =>
            {
                dialog.ConvertScannedToJpeg = true;
                dialog.JpegCompressionLevel = 60;
                Ui.Get<Button>(dialog, "OKBtn").PerformClick();
            });
            Ui.Click(main, "CompressionSettingsMenuItem_Click");
            // The Ghostscript path is entered in the PDF settings; it is saved through that form's
            // OK button.
            Ui.OnDialog<PdfSettingsForm>(dialog =>
            {
                Ui.Get<TextBox>(dialog, "GSExeBox").Text = "/usr/bin/gs";
                Ui.Get<Button>(dialog, "OKBtn").PerformClick();
            });
            Ui.Click(main, "PdfConvSettingsMenuItem_Click");
            AppConfig config = Core.OpenSettingFile<AppConfig>("AppConfig");
            Assert.True(config.ConvertScannedImagesToJpeg);
            Assert.Equal(60, config.JpegCompressionLevel);
            Assert.Equal("/usr/bin/gs", config.PdfConversionSettings.PathToGSExecutable);

            // Duplex starts off, so one click turns it on, and the button's text shows this.
            Ui.Click(main, "DuplexModeBtn_Click");
            Assert.Equal("Duplex: ON", Ui.Get<ToolStripButton>(main, "DuplexModeBtn").Text);
            main.Close();
        }

        /// <summary>
        /// The folder scanner delivers three white PNG pages, 60 pixels wide and 80, 81 and 82
        /// pixels high. The job scans them into a batch and checks both the review form and the
        /// files on disk.
        /// </summary>
        public static void ScanBatch(int port)
        {
            Env.Registered("Clinic");
            for (int page = 0; page < 3; page++)
                Env.Page(Path.Combine(Env.Base, "ScannerPages", "page" + page + ".png"), 60, 80 + page, Color.White, ImageFormat.Png);
            MainForm main = Env.OpenMainForm();
            // The scanner's settings were saved before, and are loaded into it for the scan.
            Ui.OnDialog<Form>(dialog => dialog.DialogResult = DialogResult.OK);
            // The scanner's dialog is confirmed without changes.
            Ui.Click(main, "ScannerSettingsBtn_ButtonClick");

            // -1 means the review form has not opened yet; 0 would mean a review that showed no
            // pages.
            int pagesShown = -1;
            Ui.OnDialog<ScanBatchForm>(review =>
            {
                pagesShown = Ui.Get<ListView>(review, "BatchImageList").Items.Count;
                review.Close();
            });
            // The second batch-type item starts the scan, and the stored batch type is expected to
            // be Encounter Forms.
            Ui.Click(main, "batchTypeItem_Click", Ui.Get<ToolStripDropDownButton>(main, "StartScanBatchBtn").DropDownItems[1]);
            // The review can close before the main window goes back to Idle, so the job waits for
            // both conditions.
            Ui.Pump(() => pagesShown >= 0 && Env.State(main) == "Idle", "the scanned batch to open for review");

            ScanBatch batch = Assert.Single(ScanBatches.LoadBatchList(VALDEZO.GALLENEX.Scanning.Common.ScanBatch.Statuses.Pending));
            Assert.Equal("Encounter Forms", batch.BatchType.Description.Value);
            // The PNG pages are stored as JPEG files, numbered from zero in scan order:
            // Scan000.jpg to Scan002.jpg.
            Assert.Equal(new[] { "Scan000.jpg", "Scan001.jpg", "Scan002.jpg" },
                ScanBatches.GetBatchImageFilePaths(AppConfig.Get(), batch).Select(f => f.Name));
            Assert.Equal(3, pagesShown);
            // The pending list shows only the new batch, matched by ID.
            Assert.Equal(batch.ID.Value, Assert.Single(Ui.Get<BatchListView>(main, "PendingBatchListView").Batches).ID.Value);
            main.Close();
        }

        /// <summary>
        /// Six pages are ready, but the scanner is held after the second page until the user
        /// cancels. The job expects a batch of two pages, reviewed once, and not saved again when
        /// the scanner later reports the cancel.
        /// </summary>
        public static void CancelScanning(int port)
        {
            Env.Registered("Clinic");
            for (int page = 0; page < 6; page++)
                Env.Page(Path.Combine(Env.Base, "ScannerPages", "page" + page + ".png"), 60, 80, Color.White, ImageFormat.Png);
            MainForm main = Env.OpenMainForm();

            // The scanner stops after its second page until the user has cancelled.
            var secondPage = new ManualResetEvent(false);
            // The review step sets this, which releases the handler blocked on the scanner's
            // second page.
            var cancelled = new ManualResetEvent(false);
            var scannerCancelled = new ManualResetEvent(false);
            int pages = 0;
            Ui.Click(main, "batchTypeItem_Click", Ui.Get<ToolStripDropDownButton>(main, "StartScanBatchBtn").DropDownItems[0]);
            TwainController controller = Ui.Get<TwainController>(main, "_scanController");
            // When the second page arrives, the handler blocks for up to 30 seconds. The scan
            // stays on that page until the cancel has been clicked and the review has opened.
            controller.ImageAcquired += (sender, e) =>
            {
                if (++pages == 2)
                {
                    secondPage.Set();
                    cancelled.WaitOne(30000);
                }
            };
            controller.AcquireCanceled += (sender, e) => scannerCancelled.Set();
            // WaitOne(0) checks without blocking, so the UI keeps running while the first two
            // pages arrive.
            Ui.Pump(() => secondPage.WaitOne(0), "two pages");
            int reviews = 0;
            Ui.OnDialog<ScanBatchForm>(review =>
            {
                reviews++;
                // The scanner takes the cancel at its next page and reports it while the batch is
                // reviewed; that finishes nothing more, and the batch is not saved again.
                FileInfo saved = new DirectoryInfo(Path.Combine(Env.Base, "Batches"))
                    .GetFiles(Ui.Get<ScanBatch>(review, "Batch").ID.Value + "*", SearchOption.AllDirectories).Single();
                saved.LastWriteTime = new DateTime(2000, 1, 1);
                // Releasing the handler lets the scanner take the cancel when the next page comes.
                cancelled.Set();
                Ui.Pump(() => scannerCancelled.WaitOne(0), "the scanner's cancel");
                // DoEvents runs any handlers queued by the cancel report before the write time is
                // read again.
                Application.DoEvents();
                saved.Refresh();
                // The year is still the old one, so the cancel report did not save the batch
                // again.
                Assert.Equal(2000, saved.LastWriteTime.Year);
                review.Close();
            });
            // Cancel is clicked while the scanner is held on its second page.
            Ui.Click(main, "CancelScanningBtn_Click");
            Ui.Pump(() => reviews > 0 && Env.State(main) == "Idle", "the cancelled batch");

            ScanBatch batch = Assert.Single(ScanBatches.LoadBatchList(VALDEZO.GALLENEX.Scanning.Common.ScanBatch.Statuses.Pending));
            // The batch keeps only the two pages acquired before the cancel. It was reviewed once
            // and appears once in the pending list.
            Assert.Equal(2, ScanBatches.GetBatchImageFilePaths(AppConfig.Get(), batch).Length);
            Assert.Equal(1, reviews);
            Assert.Single(Ui.Get<BatchListView>(main, "PendingBatchListView").Batches);
            main.Close();
        }

        /// <summary>
        /// Env.Batch makes pages that are 40 plus their index pixels wide and 20 high: Scan000 is
        /// 40 by 20, Scan001 is 41 by 20 and Scan002 is 42 by 20.
        /// </summary>
        public static void ReviewBatch(int port)
        {
            LoginInfo clinic = Env.Registered("Clinic");
            ScanBatch batch = Env.Batch(clinic.Database, VALDEZO.GALLENEX.Scanning.Common.ScanBatch.Statuses.Pending, 3);
            MainForm main = Env.OpenMainForm();
            using (var form = new ScanBatchForm(main, batch))
            {
                form.Show();
                ListView pages = Ui.Get<ListView>(form, "BatchImageList");
                PictureBox image = Ui.Get<PictureBox>(form, "ImageBox");
                Panel panel = Ui.Get<Panel>(form, "ImagePanel");
                Assert.Equal(new[] { "Image 1", "Image 2", "Image 3" }, pages.Items.Cast<ListViewItem>().Select(i => i.Text));

                Ui.Click(form, "FitPageBtn_Click");
                // Fit page gives the picture exactly its panel's size.
                Assert.Equal(panel.Size, image.Size);
                Ui.Get<ToolStripComboBox>(form, "ZoomLevelBox").Text = "200%";
                Ui.Click(form, "ZoomLevelBox_SelectedIndexChanged");
                // 200% of the first page, 40 by 20, gives 80 by 40.
                Assert.Equal(new Size(80, 40), image.Size);
                Ui.Click(form, "FitWidthBtn_Click");
                // Fit width makes the picture 17 pixels narrower than its panel.
                Assert.Equal(panel.Width - 17, image.Width);

                // Rotation is saved to the page's file.
                string first = Path.Combine(ScanBatches.GetBatchImageDirectory(AppConfig.Get(), batch), "Scan000.jpg");
                // Rotation rewrites Scan000.jpg at once. Clockwise turns 40 by 20 into 20 by 40,
                // and counter-clockwise turns it back. Each Image.FromFile is disposed, so the
                // file is released before the next rotation writes it.
                Ui.Click(form, "RotateClockwiseBtn_Click");
                using (Image rotated = Image.FromFile(first))
                    Assert.Equal(new Size(20, 40), rotated.Size);
                Ui.Click(form, "RotateCounterClockwiseBtn_Click");
                using (Image back = Image.FromFile(first))
                    Assert.Equal(new Size(40, 20), back.Size);

                // Printing draws the page on one sheet, whatever printable area the printer reports
                // (Mono's report none) and whether or not the page's file says its DPI.
                using (var sheet = new Bitmap(850, 1100))
                using (Graphics g = Graphics.FromImage(sheet))
                {
                    // The margin bounds start at 100,100 and are 650 by 900 on an 850 by 1100
                    // sheet; the PageSettings are left at their defaults.
                    var print = new PrintPageEventArgs(g, new Rectangle(100, 100, 650, 900), new Rectangle(0, 0, 850, 1100), new PageSettings());
                    // OnPrintPage is called directly with these arguments. It prints the form's
                    // current image, which is the first page, back to 40 by 20 after the two
                    // turns.
                    Ui.Call(new ImagePrintDocument("Scan001.jpg", Ui.Get<Image>(form, "CurrentImage")), "OnPrintPage", print);
                    // One page takes one sheet, so HasMorePages stays false.
                    Assert.False(print.HasMorePages);
                    // At its size: 40 x 20 pixels at 96 DPI on a 96 DPI sheet.
                    Assert.NotEqual(0, sheet.GetPixel(10, 10).A);
                    // A new Bitmap starts fully transparent. Paint at 10,10, which lies outside
                    // the 100,100 margin, shows the page is drawn from the sheet's corner. No
                    // paint at 200,100 shows it was not stretched.
                    Assert.Equal(0, sheet.GetPixel(200, 100).A);
                }

                // Deleting a page is undone in place, and applied only on save.
                pages.Items[1].Selected = true;
                // Deleting the second item takes Image 2 out of the list, and undo puts it back in
                // its place.
                Ui.Click(form, "DeleteImageBtn_Click");
                Assert.Equal(new[] { "Image 1", "Image 3" }, pages.Items.Cast<ListViewItem>().Select(i => i.Text));
                Ui.Click(form, "UndoImageDeleteBtn_Click");
                Assert.Equal(new[] { "Image 1", "Image 2", "Image 3" }, pages.Items.Cast<ListViewItem>().Select(i => i.Text));
                // Delete typed in the zoom box edits its text; no page goes.
                Ui.Get<ToolStripComboBox>(form, "ZoomLevelBox").Focus();
                // The Delete key reaches the form's key handler while the zoom box has focus, and
                // all three items stay.
                Ui.Call(form, "OnKeyDown", new KeyEventArgs(Keys.Delete));
                Assert.Equal(3, pages.Items.Count);
                pages.Items[2].Selected = true;
                // This delete changes only the list: all three files stay on disk until the batch
                // is saved.
                Ui.Click(form, "DeleteImageBtn_Click");
                Assert.Equal(3, ScanBatches.GetBatchImageFilePaths(AppConfig.Get(), batch).Length);

                // Index 2 in the batch-type box is Payments, as read back after the save.
                Ui.Get<ComboBox>(form, "BatchTypeBox").SelectedIndex = 2;
                Ui.Get<TextBox>(form, "BatchCommentsBox").Text = "Checked twice";
                Ui.Click(form, "SaveAndCloseBtn_Click");
                Assert.False(form.Visible);
            }

            ScanBatch saved = ScanBatches.LoadBatch(clinic.Database, batch.ID.Value);
            Assert.Equal("Payments", saved.BatchType.Description.Value);
            Assert.Equal("Checked twice", saved.UserComments.Value);
            // After the save the batch keeps Scan000 and Scan001; Scan002, the third page deleted
            // above, is gone.
            Assert.Equal(new[] { "Scan000.jpg", "Scan001.jpg" }, ScanBatches.GetBatchImageFilePaths(AppConfig.Get(), saved).Select(f => f.Name));
            main.Close();
        }

        /// <summary>
        /// The first batch is moved from Clinic to Billing and then accepted from its review form.
        /// A second batch is deleted from its own form.
        /// </summary>
        public static void MoveAcceptAndDeleteInReview(int port)
        {
            LoginInfo clinic = Env.Registered("Clinic");
            LoginInfo billing = Env.Registered("Billing");
            ScanBatch moved = Env.Batch(clinic.Database, VALDEZO.GALLENEX.Scanning.Common.ScanBatch.Statuses.Pending, 2);
            ScanBatch deleted = Env.Batch(clinic.Database, VALDEZO.GALLENEX.Scanning.Common.ScanBatch.Statuses.Pending, 1);
            MainForm main = Env.OpenMainForm();

            using (var form = new ScanBatchForm(main, moved))
            {
                form.Show();
                Ui.Answer("Change Database?", DialogResult.OK);
                // Choosing Billing raises Change Database?, and the batch has moved by the time
                // that prompt has been answered.
                Ui.Get<ComboBox>(form, "DBBox").SelectedItem = billing.Database;
                Ui.Pump(() => Ui.AllAnswered, "the move");
                // Once moved, the batch loads only under Billing, with both pages. The moved
                // variable is reloaded so that the accept check looks at the Billing copy.
                Assert.Null(ScanBatches.LoadBatch(clinic.Database, moved.ID.Value));
                moved = ScanBatches.LoadBatch(billing.Database, moved.ID.Value);
                Assert.Equal(2, ScanBatches.GetBatchImageFilePaths(AppConfig.Get(), moved).Length);

                Ui.Click(form, "AcceptBtn_ButtonClick");
                // Accept writes the Accepted status to the batch file.
                Assert.Equal(VALDEZO.GALLENEX.Scanning.Common.ScanBatch.Statuses.Accepted, Env.StatusOnDisk(moved));
            }
            using (var form = new ScanBatchForm(main, deleted))
            {
                form.Show();
                Ui.Answer("Delete Batch?", DialogResult.OK);
                Ui.Click(form, "DeleteBatchBtn_Click");
                // Once the delete is confirmed, the batch file is gone and LoadBatch finds
                // nothing.
                Assert.Null(Env.StatusOnDisk(deleted));
            }
            main.Close();
        }

        public static void ImportBatch(int port)
        {
            Env.Registered("Clinic");
            // JPEG conversion of imports and the Ghostscript path are saved before the main window
            // opens.
            AppConfig.Get().ConvertImportedImagesToJpeg = true;
            AppConfig.Get().PdfConversionSettings.PathToGSExecutable = "/usr/bin/gs";
            AppConfig.Save();
            string folder = Path.Combine(Env.Base, "Import");
            Env.Page(Path.Combine(folder, "a.bmp"), 30, 30, Color.Red, ImageFormat.Bmp);
            // A two-page, 16 by 8 grey TIFF in a subfolder, found only because subfolder import is
            // turned on.
            Env.MultiPageTiff(Path.Combine(folder, "sub", "b.tif"), 16, 8, 0x20, 0xE0);
            // Two blank pages of 72 by 72 points.
            Env.Pdf(Path.Combine(folder, "d.pdf"), 2, 72, 72);
            string zipped = Path.Combine(Env.Base, "Zipped");
            Env.Page(Path.Combine(zipped, "c.png"), 30, 30, Color.Blue, ImageFormat.Png);
            // c.png is zipped from a separate folder, so it reaches the import only through c.zip.
            ZipFile.CreateFromDirectory(zipped, Path.Combine(folder, "c.zip"));
            MainForm main = Env.OpenMainForm();

            int pagesShown = -1;
            Ui.OnDialog<BatchImportForm>(import =>
            {
                // Index 3 in the batch-type box is Other.
                Ui.Get<ComboBox>(import, "BatchTypeBox").SelectedIndex = 3;
                Ui.Get<TextBox>(import, "ImageSourceDirectoryBox").Text = folder;
                Ui.Get<CheckBox>(import, "ImportSubFoldersBox").Checked = true;
                Ui.Get<CheckBox>(import, "ImportPDFBox").Checked = true;
                Ui.Get<CheckBox>(import, "ImportZipsBox").Checked = true;
                Ui.Click(import, "ImportBtn_Click");
            });
            Ui.OnDialog<ScanBatchForm>(review =>
            {
                pagesShown = Ui.Get<ListView>(review, "BatchImageList").Items.Count;
                review.Close();
            });
            Ui.Click(main, "ImportBatchBtn_Click");

            ScanBatch batch = Assert.Single(ScanBatches.LoadBatchList(VALDEZO.GALLENEX.Scanning.Common.ScanBatch.Statuses.Pending));
            Assert.Equal("Other", batch.BatchType.Description.Value);
            // Multi-page TIFFs are split, and what is not JPEG or PNG is converted to JPEG.
            Assert.Equal(new[] { "a.jpg", "b.001.jpg", "b.002.jpg", "c.png", "d001.png", "d002.png" },
                ScanBatches.GetBatchImageFilePaths(AppConfig.Get(), batch).Select(f => f.Name).OrderBy(n => n, StringComparer.Ordinal));
            Assert.Equal(6, pagesShown);

            // A cancelled import adds no batch.
            // (Ghostscript's pages take long enough to cancel in between.)
            Directory.CreateDirectory(Path.Combine(folder, "long"));
            // The PDF has forty pages of 612 by 792 points, with a small PNG beside it in the same
            // folder.
            Env.Pdf(Path.Combine(folder, "long", "long.pdf"), 40, 612, 792);
            Env.Page(Path.Combine(folder, "long", "page.png"), 8, 8, Color.Green, ImageFormat.Png);
            Ui.OnDialog<BatchImportForm>(import =>
            {
                Ui.Get<ComboBox>(import, "BatchTypeBox").SelectedIndex = 0;
                Ui.Get<TextBox>(import, "ImageSourceDirectoryBox").Text = Path.Combine(folder, "long");
                Ui.Get<CheckBox>(import, "ImportPDFBox").Checked = true;
                Ui.Answer("Cancel?", DialogResult.Yes);
                // The first click starts the import. The second click, made while it is still
                // running, asks Cancel?, which is answered Yes.
                Ui.Click(import, "ImportBtn_Click");
                Ui.Click(import, "ImportBtn_Click");
                // The job waits for the _importing flag to clear before closing the form.
                Ui.Pump(() => !Ui.Get<bool>(import, "_importing"), "the import to stop");
                import.Close();
            });
            Ui.Click(main, "ImportBatchBtn_Click");
            // The pending list still holds only the batch from the first import.
            Assert.Single(ScanBatches.LoadBatchList(VALDEZO.GALLENEX.Scanning.Common.ScanBatch.Statuses.Pending));
            main.Close();
        }

        public static void AcceptAndDeleteFromList(int port)
        {
            LoginInfo clinic = Env.Registered("Clinic");
            ScanBatch accepted = Env.Batch(clinic.Database, VALDEZO.GALLENEX.Scanning.Common.ScanBatch.Statuses.Pending, 1);
            ScanBatch deleted = Env.Batch(clinic.Database, VALDEZO.GALLENEX.Scanning.Common.ScanBatch.Statuses.Pending, 1);
            MainForm main = Env.OpenMainForm();
            BatchListView list = Ui.Get<BatchListView>(main, "PendingBatchListView");
            ContextMenuStrip menu = Ui.Get<ContextMenuStrip>(main, "PendingBatchMenu");
            Assert.Equal(2, list.Batches.Length);

            // Both handlers act on the batch in the menu's Tag, taken here from the list's own
            // objects.
            menu.Tag = list.Batches.First(b => b.ID.Value == accepted.ID.Value);
            Ui.Click(main, "AcceptBatchMenuItem_Click");
            Assert.Equal(VALDEZO.GALLENEX.Scanning.Common.ScanBatch.Statuses.Accepted, Env.StatusOnDisk(accepted));

            menu.Tag = list.Batches.First(b => b.ID.Value == deleted.ID.Value);
            Ui.Answer("Delete Batch?", DialogResult.OK);
            Ui.Click(main, "DeleteBatchMenuItem_Click");
            Assert.Null(Env.StatusOnDisk(deleted));
            // The list is empty: the accepted batch has left the pending list as well.
            Assert.Empty(list.Batches);

            // An accepted batch is no longer pending.
            string refusal = null;
            menu.Tag = accepted;
            // Accepting the same batch again is refused with an error message containing "cannot
            // be accepted".
            Ui.Answer("Error", DialogResult.OK, text => refusal = text);
            Ui.Click(main, "AcceptBatchMenuItem_Click");
            Assert.Contains("cannot be accepted", refusal);
            main.Close();
        }

        public static void UploadNow(int port)
        {
            Env.StartServer(port);
            LoginInfo clinic = Env.Register();
            // An accepted batch of ten pages and a pending batch of one page, both under Clinic.
            ScanBatch batch = Env.Batch(clinic.Database, VALDEZO.GALLENEX.Scanning.Common.ScanBatch.Statuses.Accepted, 10);
            ScanBatch pending = Env.Batch(clinic.Database, VALDEZO.GALLENEX.Scanning.Common.ScanBatch.Statuses.Pending, 1);
            MainForm main = Env.OpenMainForm();

            Ui.Click(main, "UploadNowMenuItem_Click");

            // The asserts follow the click directly, without waiting.
            Assert.Equal(VALDEZO.GALLENEX.Scanning.Common.ScanBatch.Statuses.Uploaded, Env.StatusOnDisk(batch));
            Assert.Equal(VALDEZO.GALLENEX.Scanning.Common.ScanBatch.Statuses.Pending, Env.StatusOnDisk(pending));
            // ServerCalls counts the log lines that contain " UploadImageFiles " and the details.
            // The ten pages arrive in one call of 8 and one of 2, and all ten files end up in the
            // batch's images folder on the server.
            Assert.Equal(1, Env.ServerCalls("UploadImageFiles", batch.ID.Value + " 8 images"));
            Assert.Equal(1, Env.ServerCalls("UploadImageFiles", batch.ID.Value + " 2 images"));
            string stored = Path.Combine(Env.Base, "Server", "Data", "Clinic", batch.ID.Value, "images");
            Assert.Equal(10, Directory.GetFiles(stored).Length);
            main.Close();
        }

        public static void UploadService(int port)
        {
            Env.StartServer(port);
            LoginInfo clinic = Env.Register();
            // Automatic transmission is saved to disk, where the service reads its settings.
            AppConfig.Get().TransmitSchedule = new TransmitSchedule { ScheduleType = ScheduleType.Automatic };
            AppConfig.Save();
            ScanBatch accepted = Env.Batch(clinic.Database, VALDEZO.GALLENEX.Scanning.Common.ScanBatch.Statuses.Accepted, 2);
            // Uploaded before; the server asks for it again.
            ScanBatch resend = Env.Batch(clinic.Database, VALDEZO.GALLENEX.Scanning.Common.ScanBatch.Statuses.Uploaded, 1);
            string resendFolder = Path.Combine(Env.Base, "Server", "Data", "Clinic", resend.ID.Value);
            Directory.CreateDirectory(resendFolder);
            // An empty restore file in the batch's server folder marks it to be sent again. After
            // the resend the file is gone.
            File.WriteAllText(Path.Combine(resendFolder, "restore"), string.Empty);
            // Uploaded long ago, and the images of a batch that is gone.
            ScanBatch old = Env.Batch(clinic.Database, VALDEZO.GALLENEX.Scanning.Common.ScanBatch.Statuses.Uploaded, 1);
            // The batch file's write time is set eight days back; the service is expected to
            // remove that batch.
            File.SetLastWriteTime(ScanBatches.GetBatchFilePath(old), DateTime.Now.AddDays(-8));
            // A folder named by a new GUID in the image cache belongs to no batch.
            string orphan = Path.Combine(ScanBatches.GetImageCacheDirectory(AppConfig.Get(), clinic.Database), Guid.NewGuid().ToString("N"));
            Env.Page(Path.Combine(orphan, "Scan000.jpg"), 10, 10, Color.Gray, ImageFormat.Jpeg);

            var service = new AppServiceWrapper();
            // The service runs until the server logs MarkScanBatchUploaded for the resent batch,
            // or for up to 20 seconds. The finally shuts it down even if the wait throws.
            service.Run(new string[0], null);
            try
            {
                DateTime until = DateTime.Now.AddSeconds(20);
                while (Env.ServerCalls("MarkScanBatchUploaded", resend.ID.Value) == 0 && DateTime.Now < until)
                    Thread.Sleep(100);
            }
            finally
            {
                service.Shutdown();
            }

            Assert.Equal(VALDEZO.GALLENEX.Scanning.Common.ScanBatch.Statuses.Uploaded, Env.StatusOnDisk(accepted));
            Assert.Equal(2, Directory.GetFiles(Path.Combine(Env.Base, "Server", "Data", "Clinic", accepted.ID.Value, "images")).Length);
            Assert.Equal(VALDEZO.GALLENEX.Scanning.Common.ScanBatch.Statuses.Uploaded, Env.StatusOnDisk(resend));
            Assert.False(File.Exists(Path.Combine(resendFolder, "restore")));
            Assert.Null(Env.StatusOnDisk(old));
            Assert.False(Directory.Exists(orphan));
            // The accepted batch's local images are kept after upload, while the old batch and the
            // orphan folder are removed.
            Assert.True(Directory.Exists(ScanBatches.GetBatchImageDirectory(AppConfig.Get(), accepted)));
        }

        /// <summary>
        /// The upload service, run as a user runs it (its own process, /run:debug), installs the newer
        /// package the server offers; the install ends that process before it replaces its files.
        /// </summary>
        public static void UploadServiceInstallsUpdate(int port)
        {
            Env.StartServer(port);
            Env.Register();
            string update = Path.Combine(Env.Base, "Update");
            Directory.CreateDirectory(update);
            // The update holds the program's dll and exe files plus a marker file, whose text
            // shows later whether the update was installed.
            foreach (string file in Directory.GetFiles(Env.Base).Where(f => f.EndsWith(".dll") || f.EndsWith(".exe")))
                File.Copy(file, Path.Combine(update, Path.GetFileName(file)));
            File.WriteAllText(Path.Combine(update, "marker.txt"), "update");
            ZipFile.CreateFromDirectory(update, update + ".zip");
            // The zip is packaged with the program's exe named and placed in the server's folder,
            // where the server offers it.
            InstallTools.CreateInstallPackage(update + ".zip", Path.Combine(Env.Base, "Server", "ScanningAgent-99.0.0.0.package"), "VALDEZO.GALLENEX.Scanning.exe");

            var start = new System.Diagnostics.ProcessStartInfo(Path.Combine(Env.Base, "VALDEZO.GALLENEX.Scanning.exe"), "/run:debug")
            {
                UseShellExecute = false,
                WorkingDirectory = Env.Base,
            };
            using (System.Diagnostics.Process service = System.Diagnostics.Process.Start(start))
            {
                try
                {
                    string log = string.Empty;
                    DateTime until = DateTime.Now.AddSeconds(60);
                    // Checks every half second, for up to 60 seconds, every Install.logx under
                    // Installs; that folder may not exist at first.
                    while (!log.Contains("Installation completed successfully") && DateTime.Now < until)
                    {
                        Thread.Sleep(500);
                        string[] logs = Directory.Exists(Path.Combine(Env.Base, "Installs"))
                            ? Directory.GetFiles(Path.Combine(Env.Base, "Installs"), "Install.logx", SearchOption.AllDirectories) : new string[0];
                        log = string.Join("\n", logs.Select(File.ReadAllText));
                    }
                    Assert.Contains("Installation completed successfully", log);
                    // The process must end within 10 seconds after the success line appears.
                    Assert.True(service.WaitForExit(10000), "the service that started the install has ended");
                }
                finally
                {
                    // Kills a service that is still running, so a failed job does not leave it
                    // holding the program's files.
                    if (!service.HasExited)
                        service.Kill();
                }
            }
            // marker.txt now sits in the base folder with the text "update", so the package's
            // files replaced the program's.
            Assert.Equal("update", File.ReadAllText(Path.Combine(Env.Base, "marker.txt")));
            // The server logged exactly one CheckForInstallUpdate call.
            Assert.Equal(1, Env.ServerCalls("CheckForInstallUpdate"));
        }

        public static void ApplicationSettings(int port)
        {
            LoginInfo clinic = Env.Registered("Clinic");
            MainForm main = Env.OpenMainForm();
            string cache = Path.Combine(Env.Base, "Cache");
            Ui.OnDialog<AppSettingsForm>(dialog =>
            {
                Ui.Get<TextBox>(dialog, "ImageCachePathBox").Text = cache;
                Ui.Get<RadioButton>(dialog, "IntervalBtn").Checked = true;
                // An interval schedule of 15 minutes, read back as MinuteIntervalCount.
                Ui.Get<NumericUpDown>(dialog, "IntervalBox").Value = 15;
                Ui.Get<Button>(dialog, "OKBtn").PerformClick();
            });
            Ui.Click(main, "AppSettingsMenuItem_Click");

            // The service reads its settings from disk.
            AppConfig config = AppConfig.Get(false);
            Assert.Equal(ScheduleType.Interval, config.TransmitSchedule.ScheduleType);
            Assert.Equal(15, config.TransmitSchedule.MinuteIntervalCount);
            ScanBatch batch = ScanBatches.Create(clinic.Database, ScanBatchTypes.All[0]);
            // A new batch's image folder lies under the cache path that was chosen.
            Assert.StartsWith(cache, ScanBatches.GetBatchImageDirectory(config, batch));
            main.Close();
        }

        public static void ViewLogs(int port)
        {
            Env.Registered("Clinic");
            MainForm main = Env.OpenMainForm();
            // Writes one entry in a Test category.
            VALDEZO.GALLENEX.Scanning.Logging.ScanLog.Instance.Write(logging::ELBEFEN.Dravimex.Logging.Category.Create("Test"), "Job test");
            // The log writes in the background.
            Ui.Pump(() => Directory.GetFiles(Env.Base, "ScanLog.logx", SearchOption.AllDirectories).Length > 0, "the scan log");
            Ui.Click(main, "ViewLogsMenuItem_Click");
            // The viewer is found among the open forms by its type name, and it must be the only
            // one.
            Form viewer = Application.OpenForms.Cast<Form>().Single(f => f.GetType().Name == "LogViewerForm");
            Assert.True(viewer.Visible);
            LogViewer logs = viewer.Controls.OfType<LogViewer>().Single();
            // The viewer's list of logs includes ScanLog.
            Assert.Contains("ScanLog", logs.Logs.Select(l => l.LogName));
            viewer.Close();
            main.Close();
        }

        public static void CreateInstallPackage(int port)
        {
            Env.Registered("Clinic");
            string program = Path.Combine(Env.Base, "Program");
            Directory.CreateDirectory(program);
            foreach (string file in Directory.GetFiles(Env.Base, "*.dll").Concat(Directory.GetFiles(Env.Base, "*.exe")))
                File.Copy(file, Path.Combine(program, Path.GetFileName(file)));
            string zip = Path.Combine(Env.Base, "agent.zip");
            ZipFile.CreateFromDirectory(program, zip);
            string package = Path.Combine(Env.Base, "agent.package");
            MainForm main = Env.OpenMainForm();

            // The open dialog is answered with agent.zip and the save dialog with agent.package;
            // an Information message follows.
            Ui.OnDialog<Form>(dialog => Ui.ChooseFile(Ui.Get<OpenFileDialog>(main, "ZipFileSelectionDialog"), zip));
            Ui.OnDialog<Form>(dialog => Ui.ChooseFile(Ui.Get<SaveFileDialog>(main, "InstallPackageSaveDialog"), package));
            Ui.Answer("Information", DialogResult.OK);
            Ui.Click(main, "CreateInstallPackageMenuItem_Click");
            // The package file exists and is not empty.
            Assert.True(new FileInfo(package).Length > 0);
            main.Close();
        }

        public static void HideToTrayWhileScanning(int port)
        {
            Env.Registered("Clinic");
            MainForm main = Env.OpenMainForm();
            NotifyIcon tray = Ui.Get<NotifyIcon>(main, "TaskTrayIcon");
            // _state is set to Scanning, parsed into the field's own enum type.
            Ui.Set(main, "_state", Enum.Parse(Ui.Get<object>(main, "_state").GetType(), "Scanning"));
            main.Close();
            // While scanning, Close hides the window and shows the tray icon; the window is not
            // disposed.
            Assert.False(main.IsDisposed);
            Assert.False(main.Visible);
            Assert.True(tray.Visible);
            // A double click on the tray icon brings the window back and hides the icon.
            Ui.Click(main, "TaskTrayIcon_MouseDoubleClick", tray, new MouseEventArgs(MouseButtons.Left, 2, 0, 0, 0));
            Assert.True(main.Visible);
            Assert.False(tray.Visible);
            // A second start of the program restores it too.
            main.Close();
            Assert.False(main.Visible);
            // OnStartupNextInstance, called with a null argument, also brings the hidden window
            // back.
            Ui.Call(main, "OnStartupNextInstance", new object[] { null });
            Assert.True(main.Visible);
            // The state goes back to Idle before the last Close; while it reads Scanning, Close
            // only hides the window, as shown above.
            Ui.Set(main, "_state", Enum.Parse(Ui.Get<object>(main, "_state").GetType(), "Idle"));
            main.Close();
        }
    }
}
