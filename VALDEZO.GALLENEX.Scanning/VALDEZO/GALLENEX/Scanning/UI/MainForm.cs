/*
 * Runs the scanning agent's main window: a state machine enables toolbar actions, TWAIN
 * acquisition fills scan batches, and a list shows pending batches. Construction loads databases
 * and batch types and recovers unfinished batches, then a one-shot timer creates the TWAIN
 * acquisition and picks a device. A batch-type click saves a Created batch and starts a non-modal
 * acquire. Controller events then write page files, sharing a page counter and a cancel flag with
 * the UI. When acquisition ends, thread-pool processing expands and converts the images, and
 * FinishScanBatch, back on the UI thread, marks the batch Pending and opens it for review.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Management;
using System.ServiceProcess;
using System.Threading;
using System.Windows.Forms;
using System.Linq;
using Microsoft.VisualBasic.ApplicationServices;
using Atalasoft.Twain;
using VALDEZO.GALLENEX.Scanning.Common;
using VALDEZO.GALLENEX.Scanning.Logging;
using VALDEZO.GALLENEX.Scanning.Objects;
using VALDEZO.GALLENEX.Scanning.Properties;
using VALDEZO.GALLENEX.Scanning.Service;
using VALDEZO.GALLENEX.Scanning.Settings;
using ELBEFEN.Dravimex.Coms.ObjectModel;
using ELBEFEN.Dravimex.Hosting.Service;
using ELBEFEN.Dravimex.Hosting.Service.Install;
using ELBEFEN.Dravimex.Hosting.Service.UI;
using ELBEFEN.Dravimex.Logging;

namespace VALDEZO.GALLENEX.Scanning.UI
{
    public class MainForm : BaseConfigForm
    {
        /// <summary>
        /// Category attached to every ScanLog.Write entry from the acquisition event handlers
        /// below.
        /// </summary>
        private static readonly Category LogCategory = Category.Create("Scan Form");

        /// <summary>
        /// The property has the same name as its type, so ScanLog.Instance inside the getter
        /// resolves to the type's static member, and callers in this class write ScanLog.Write
        /// without any qualifier.
        /// </summary>
        private static ScanLog ScanLog
        {
            get { return ScanLog.Instance; }
        }

        /// <summary>
        /// The form starts in TwainInit, moves to Idle or TwainError when InitTimer fires, and
        /// switches between Idle and the two scanning states as batches start and finish. The
        /// CurrentState setter turns each value into enabled toolbar controls.
        /// </summary>
        private enum States
        {
            TwainInit,
            TwainError,
            Idle,
            Scanning,
            ScanningPaused,
        }

        /// <summary>
        /// These delegate types give BeginInvoke a typed target when a method has to post itself
        /// back to the UI thread from a controller event or a thread-pool thread.
        /// </summary>
        private delegate void CancelScanHandler(bool twainCancel, Exception scanningEx);
        private delegate void FinishScanBatchHandler();
        private delegate void SetStatusTextHandler(string text);
        private delegate void ShowErrorHandler(Exception ex);
        
        /// <summary>
        /// Menu entry for one registered database in the searchable database drop-down. It keeps
        /// the LoginInfo so the click handler can make it the selected database.
        /// </summary>
        private class DatabaseSearchTargetMenuItem : SearchTargetMenuItem
        {
            /// <summary>
            /// Read by dbItem_Click to set AppConfig's SelectedDatabase. It is assigned once, in
            /// the constructor.
            /// </summary>
            public readonly LoginInfo LoginInfo;

            public DatabaseSearchTargetMenuItem(LoginInfo loginInfo)
            {
                LoginInfo = loginInfo;
                // Shown as name, dash, description, so a database named Main with the description
                // Live data appears as "Main - Live data".
                Text = string.Format("{0} - {1}", loginInfo.Database.Name, loginInfo.Database.Description);
            }

            /// <summary>
            /// An exact match on the database name, ignoring case, is marked as the default match,
            /// so typing a full name selects that entry ahead of partial matches.
            /// </summary>
            protected internal override bool IsSearchMatch(string searchText, ref bool defaultMatch)
            {
                if (string.Equals(LoginInfo.Database.Name, searchText, StringComparison.OrdinalIgnoreCase))
                {
                    defaultMatch = true;
                    return true;
                }
                // Any text that is not an exact name match falls back to the base matching rules,
                // and defaultMatch is left as the caller passed it.
                return base.IsSearchMatch(searchText, ref defaultMatch);
            }
        }

        /// <summary>
        /// Backing field for CurrentState. Always assign through the property so the toolbar is
        /// refreshed as well.
        /// </summary>
        private States _state;
        /// <summary>
        /// Created in InitTimer_Tick and null until then. LoadDevices and SelectDevice enumerate
        /// its Devices, so neither may run before the timer has fired.
        /// </summary>
        private Acquisition _twainAcquisition;
        /// <summary>
        /// The device used for scanning and for the settings dialog. It stays null when no TWAIN
        /// devices are found, which keeps the Start button disabled in the Idle state.
        /// </summary>
        private Device _scannerDevice;
        /// <summary>
        /// The user's duplex choice. It is held only in this form and handed to StartScanBatch for
        /// each new batch.
        /// </summary>
        private bool _duplexEnabled;
        /// <summary>
        /// The batch being scanned. It is set in StartScanBatch, read from controller event threads
        /// and the processing thread to build file paths, and cleared by FinishScanBatch.
        /// </summary>
        private ScanBatch _currentScanBatch;
        /// <summary>
        /// Backing field for ScanController. Always change it through the property so event
        /// handlers are attached and detached together.
        /// </summary>
        private TwainController _scanController;
        /// <summary>
        /// Shared with the transfer event handlers. Once true, those handlers set CancelPending
        /// instead of writing more files.
        /// </summary>
        private bool _scanCanceled;
        /// <summary>
        /// Settings loaded for the device when a scan starts.
        /// </summary>
        private ScannerSettings _currentScanSettings;
        /// <summary>
        /// Number of pages acquired in the current batch. It supplies the three-digit number in
        /// each page file name and is reset to zero before every Acquire.
        /// </summary>
        private int _scanCount;

        private IContainer components;
        private ToolStrip toolStrip1;
        private NotifyIcon TaskTrayIcon;
        private StatusStrip statusStrip1;
        private ToolStripStatusLabel StatusLabel;
        private ToolStripDropDownButton ServiceBtn;
        private ToolStripMenuItem InstallServiceMenuItem;
        private ToolStripMenuItem StartServiceMenuItem;
        private ToolStripMenuItem StopServiceMenuItem;
        private ToolStripSeparator UninstallSepItem;
        private ToolStripMenuItem UninstallServiceMenuItem;
        private ToolStripLabel toolStripLabel1;
        private ToolStripDropDownButton ScannersDropDownBtn;
        private ToolStripSeparator toolStripSeparator1;
        private ToolStripLabel toolStripLabel2;
        private ToolStripDropDownButton StartScanBatchBtn;
        private ToolStripButton PauseScanningBtn;
        private ToolStripButton CancelScanningBtn;
        private System.Windows.Forms.Timer InitTimer;
        private ToolStripDropDownButton toolStripDropDownButton1;
        private ToolStripMenuItem RegistrationMenuItem;
        private ToolStripSeparator toolStripSeparator2;
        private ToolStripMenuItem CloseScannerMenuItem;
        private ToolStripLabel DBToolstripLabel;
        private ToolStripDropDownButton DBDropDownBtn;
        private ToolStripSeparator DBSepToolstripItem;
        private ToolStripMenuItem AppSettingsMenuItem;
        private GroupBox groupBox1;
        private TableLayoutPanel PendingBatchesPanel;
        private Button OpenPendingBatchBtn;
        private BatchListView PendingBatchListView;
        private ContextMenuStrip PendingBatchMenu;
        private ToolStripMenuItem AcceptBatchMenuItem;
        private ToolStripMenuItem DeleteBatchMenuItem;
        private Button ImportBatchBtn;
        private ToolStripSeparator toolStripSeparator3;
        private ToolStripMenuItem UploadNowMenuItem;
        private ToolStripSplitButton ScannerSettingsBtn;
        private ToolStripMenuItem CompressionSettingsMenuItem;
        private ToolStripMenuItem PdfConvSettingsMenuItem;
        private ToolStripMenuItem ViewLogsMenuItem;
        private ToolStripSeparator toolStripSeparator4;
        private ToolStripMenuItem InstallUpdateMenuItem;
        private OpenFileDialog InstallPackageSelectionDialog;
        private SearchContextMenuStrip DBContextMenu;
        private SearchToolStripMenuItem DBSearchMenuItem;
        private ToolStripButton DuplexModeBtn;
        private ToolStripMenuItem CreateInstallPackageMenuItem;
        private OpenFileDialog ZipFileSelectionDialog;
        private SaveFileDialog InstallPackageSaveDialog;
        
        /// <summary>
        /// The steps run in order: the controls must exist before LoadDatabases and
        /// LoadScanBatchTypes fill them, and the state is set last so the toolbar reflects the
        /// loaded databases and batch types.
        /// </summary>
        internal MainForm(ScanningApplicationDescription appDescr)
            : base(appDescr)
        {
            InitializeComponent();

            // The tray icon reuses the form's icon, which the designer loads from the form
            // resources.
            TaskTrayIcon.Icon = Icon;

            ServiceState.ApplicationDescription = appDescr;

            // The handle does not exist yet at this point, so the pending-list refresh inside
            // LoadDatabases only clears the list. OnLoad performs the real load.
            LoadDatabases();

            LoadScanBatchTypes();

            // Batches left in the Created state after an interrupted run are cleaned up before the
            // pending list is loaded for the first time.
            CheckForProblemBatches(AppConfig.Get().RegisteredDatabases.ToArray());

            // TWAIN is not touched here. Until InitTimer fires, only the database, registration,
            // settings and import actions are enabled.
            CurrentState = States.TwainInit;
        }
        /// <summary>
        /// The service state object is disposed before the designer components, and base disposal
        /// runs last.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && ServiceState != null)
            {
                ServiceState.Dispose();
            }
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }
        /// <summary>
        /// The timer is enabled here, not in the constructor, so TWAIN initialization starts only
        /// after the window is loading and can show errors with the form as their owner.
        /// </summary>
        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);

            InitTimer.Enabled = true;

            // The handle exists by now, so this call actually queues the background load of
            // pending batches.
            RefreshPendingBatches();
        }
        /// <summary>
        /// KeyPreview is enabled in the designer, so this shortcut reaches the form even when a
        /// child control has the focus.
        /// </summary>
        protected override void OnKeyDown(KeyEventArgs e)
        {
            //Alt+"D" shortcut to database selection drop-down (on all forms)
            if (e.KeyData == (Keys.Alt | Keys.D))
            {
                // The key is handled even when the drop-down is hidden, for example with a single
                // database, so Alt+D never reaches a child control.
                if (DBDropDownBtn.Visible && DBDropDownBtn.Available)
                    DBDropDownBtn.ShowDropDown();

                e.Handled = true;
                e.SuppressKeyPress = true;
            }
            
            base.OnKeyDown(e);
        }

        #region Lifecycle...
        /// <summary>
        /// Runs once, because the timer disables itself first. Failing to create the acquisition or
        /// to enumerate devices leaves the form in TwainError, where scanning stays off but
        /// settings, registration and import still work.
        /// </summary>
        private void InitTimer_Tick(object sender, EventArgs e)
        {
            InitTimer.Enabled = false;

            try
            {
                using (BeginWait())
                {
                    _twainAcquisition = new Acquisition();

                    LoadDevices();

                    // This is set after LoadDevices, so the Idle check for the Start button sees
                    // the device that was just chosen.
                    CurrentState = States.Idle;
                }
            }
            catch (Exception ex)
            {
                ShowError(ex);
                CurrentState = States.TwainError;
            } 
        }
        /// <summary>
        /// Closing while a scan is running would abandon the scan, so the form hides to the tray
        /// instead. The tray icon brings it back.
        /// </summary>
        protected override void OnClosing(CancelEventArgs e)
        {
            // The base handler runs first. The scanning check then overrides any decision it made,
            // so a running scan always keeps the form alive.
            base.OnClosing(e);

            if (IsScanning)
            {
                e.Cancel = true;
                TaskTrayIcon.Visible = true;
                Hide();
            }
        }
        /// <summary>
        /// Settings are saved on exit on a best-effort basis. A failed save must not block
        /// shutdown.
        /// </summary>
        protected override void OnClosed(EventArgs e)
        {
            // The database and device choices made in the drop-downs are written to disk only here
            // or in the handlers that call AppConfig.Save themselves.
            base.OnClosed(e);

            try
            {
                AppConfig.Save();
            }
            catch
            {
            }
        }
        #endregion

        #region Service...
        
        /// <summary>
        /// Rebuilds the service menu from the current service status. Start is enabled only when
        /// the service is Stopped and Stop only when it is Running, so in the pending and paused
        /// states neither is enabled.
        /// </summary>
        protected override void OnServiceStateChanged()
        {
            base.OnServiceStateChanged();

            if (ServiceState.IsServiceInstalled)
            {
                InstallServiceMenuItem.Visible = false;
                StartServiceMenuItem.Visible = true;
                StopServiceMenuItem.Visible = true;
                UninstallSepItem.Visible = true;
                UninstallServiceMenuItem.Visible = true;
                
                StartServiceMenuItem.Enabled =
                    (ServiceState.ServiceStatus == ServiceControllerStatus.Stopped);
                StopServiceMenuItem.Enabled =
                    (ServiceState.ServiceStatus == ServiceControllerStatus.Running);

                // An upload on demand is allowed only while the service is stopped or not
                // installed, so it cannot run at the same time as the service's own upload.
                UploadNowMenuItem.Enabled = (ServiceState.ServiceStatus == ServiceControllerStatus.Stopped);
                
                // There is no default case, so any status not listed leaves the button text as it
                // was.
                switch (ServiceState.ServiceStatus)
                {
                    case ServiceControllerStatus.Running:
                        ServiceBtn.Text = "Service: Running";
                        break;
                    case ServiceControllerStatus.ContinuePending:
                        ServiceBtn.Text = "Service: Continuing";
                        break;
                    case ServiceControllerStatus.Paused:
                        ServiceBtn.Text = "Service: Paused";
                        break;
                    case ServiceControllerStatus.PausePending:
                        ServiceBtn.Text = "Service: Pausing";
                        break;
                    case ServiceControllerStatus.StartPending:
                        ServiceBtn.Text = "Service: Starting";
                        break;
                    case ServiceControllerStatus.Stopped:
                        ServiceBtn.Text = "Service: Stopped";
                        break;
                    case ServiceControllerStatus.StopPending:
                        ServiceBtn.Text = "Service: Stopping";
                        break;
                }
            }
            else
            {
                // When the service is not installed, Install is the only service command shown,
                // and an upload on demand is always enabled.
                ServiceBtn.Text = "Service: Not Installed";
                InstallServiceMenuItem.Visible = true;
                StartServiceMenuItem.Visible = false;
                StopServiceMenuItem.Visible = false;
                UninstallSepItem.Visible = false;
                UninstallServiceMenuItem.Visible = false;
                UploadNowMenuItem.Enabled = true;
            }
        }

        /// <summary>
        /// This handler also serves the Uninstall menu item. It chooses between install and remove
        /// from the current service state, not from which item was clicked.
        /// </summary>
        private void InstallServiceMenuItem_Click(object sender, EventArgs e)
        {
            // Removing the service asks for confirmation first, but installing does not. Failures
            // from either are shown to the user and leave the menu as it was.
            try
            {
                if (ServiceState.IsServiceInstalled)
                {
                    if (MessageBox.Show(this, 
                        "Are you sure you want to un-install this service?", "Un-Install?",
                        MessageBoxButtons.OKCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
                        == DialogResult.OK)
                    {
                        using (BeginWait())
                        {
                            ServiceState.RemoveService();
                        }
                    }
                }
                else
                {
                    using (BeginWait())
                    {
                        ServiceState.InstallService();
                    }
                }
            }
            catch (Exception ex)
            {
                ShowError(ex);
            }
        }
        /// <summary>
        /// The menu state is refreshed through OnServiceStateChanged, not by this handler.
        /// </summary>
        private void StartServiceMenuItem_Click(object sender, EventArgs e)
        {
            try
            {
                using (BeginWait())
                {
                    ServiceState.StartService();
                }
            }
            catch (Exception ex)
            {
                ShowError(ex);
            }
        }
        private void StopServiceMenuItem_Click(object sender, EventArgs e)
        {
            try
            {
                using (BeginWait())
                {
                    ServiceState.StopService();
                }
            }
            catch (Exception ex)
            {
                ShowError(ex);
            }
        }
        #endregion

        #region State/UI...
        /// <summary>
        /// Read by OnClosing to decide between closing and hiding to the tray.
        /// </summary>
        private bool IsScanning
        {
            get { return (CurrentState == States.Scanning || CurrentState == States.ScanningPaused); }
        }
        /// <summary>
        /// Every assignment, including assigning the current state again, first disables all action
        /// controls and then re-enables only the ones valid for the new state. The event handlers
        /// call CurrentState = CurrentState to refresh the toolbar after a change in the database
        /// or the selection.
        /// </summary>
        private States CurrentState
        {
            get { return _state; }
            set
            {
                // The new value is stored before the switch, because the switch reads CurrentState
                // back through the getter.
                _state = value;

                // Everything the states control is switched off here first, so a control left out
                // of a case below stays disabled in that state.
                DBDropDownBtn.Enabled = false;
                ScannersDropDownBtn.Enabled = false;
                ScannerSettingsBtn.Enabled = false;
                DuplexModeBtn.Enabled = false;
                StartScanBatchBtn.Enabled = false;
                PauseScanningBtn.Enabled = false;
                CancelScanningBtn.Enabled = false;
                RegistrationMenuItem.Enabled = false;
                AppSettingsMenuItem.Enabled = false;
                OpenPendingBatchBtn.Enabled = false;
                ImportBatchBtn.Enabled = false;
                

                switch (CurrentState)
                {
                    case States.TwainInit:
                        StatusLabel.Text = "Initializing scanning components...";
                        DBDropDownBtn.Enabled = true;
                        RegistrationMenuItem.Enabled = true;
                        AppSettingsMenuItem.Enabled = true;
                        // In every non-scanning state, Open follows the list selection. In the
                        // scanning states it stays disabled, together with import and the database
                        // selector, so the database cannot change during a batch.
                        OpenPendingBatchBtn.Enabled = (PendingBatchListView.SelectedBatch != null);
                        ImportBatchBtn.Enabled = true;
                        break;
                    // After a TWAIN failure, the Settings split button stays enabled so its
                    // compression and PDF items can be reached, but the scanner drop-down and the
                    // Start button stay off.
                    case States.TwainError:
                        StatusLabel.Text = "Scanning Disabled. An error occurred connecting to scan devices.";
                        DBDropDownBtn.Enabled = true;
                        ScannerSettingsBtn.Enabled = true;
                        SetDuplexModeState();
                        RegistrationMenuItem.Enabled = true;
                        AppSettingsMenuItem.Enabled = true;
                        OpenPendingBatchBtn.Enabled = (PendingBatchListView.SelectedBatch != null);
                        ImportBatchBtn.Enabled = true;
                        break;
                    case States.Idle:
                        StatusLabel.Text = "Idle";
                        DBDropDownBtn.Enabled = true;
                        ScannersDropDownBtn.Enabled = true;
                        ScannerSettingsBtn.Enabled = true;
                        // A scan can start only when a device is selected, at least one batch type
                        // exists and a database is selected.
                        StartScanBatchBtn.Enabled = 
                            (_scannerDevice != null 
                            && StartScanBatchBtn.DropDownItems.Count > 0 
                            && AppConfig.Get().SelectedDatabase != null);
                        SetDuplexModeState();
                        RegistrationMenuItem.Enabled = true;
                        AppSettingsMenuItem.Enabled = true;
                        OpenPendingBatchBtn.Enabled = (PendingBatchListView.SelectedBatch != null);
                        ImportBatchBtn.Enabled = true;
                        break;
                    // Only Pause and Cancel are enabled while scanning. Pause reuses one button
                    // whose text and image switch between pause and resume.
                    case States.Scanning:
                        StatusLabel.Text = "Scanning...";
                        PauseScanningBtn.Enabled = true;
                        PauseScanningBtn.Text = "Pause Scanning";
                        PauseScanningBtn.Image = Resources.pause;
                        CancelScanningBtn.Enabled = true;
                        
                        break;
                    case States.ScanningPaused:
                        StatusLabel.Text = "Scanning...Paused";
                        PauseScanningBtn.Enabled = true;
                        PauseScanningBtn.Text = "Resume Scanning";
                        PauseScanningBtn.Image = Resources.play;
                        CancelScanningBtn.Enabled = true;  
                        break;
                }
            }
        }
        /// <summary>
        /// Copies _duplexEnabled into the button's checked state and text. Any exception leaves the
        /// button disabled instead of propagating into the CurrentState setter.
        /// </summary>
        private void SetDuplexModeState()
        {
            try
            {
                DuplexModeBtn.Enabled = true;
                if (_duplexEnabled)
                {
                    DuplexModeBtn.Checked = true;
                    DuplexModeBtn.Text = "Duplex: ON";
                }
                else
                {
                    DuplexModeBtn.Checked = false;
                    DuplexModeBtn.Text = "Duplex: OFF";
                }
            }
            catch
            {
                DuplexModeBtn.Enabled = false;
            }
        }
        /// <summary>
        /// Double-clicking the tray icon undoes the hide performed by OnClosing during a scan.
        /// </summary>
        private void TaskTrayIcon_MouseDoubleClick(object sender, MouseEventArgs e)
        {
            try
            {
                RestoreApplication();
            }
            catch (Exception ex)
            {
                ShowError(ex);
            }
        }
        /// <summary>
        /// Showing the form and clearing the minimized state brings it back from the tray or the
        /// taskbar. The tray icon is hidden again so it appears only while the window is hidden.
        /// </summary>
        private void RestoreApplication()
        {
            Show();
            if (WindowState == FormWindowState.Minimized)
            {
                WindowState = FormWindowState.Normal;
            }
            TaskTrayIcon.Visible = false;
        }
        /// <summary>
        /// Called when a second copy of the application is started, so the running copy comes to
        /// the front instead. The event arguments are not used, and any failure is ignored.
        /// </summary>
        internal void OnStartupNextInstance(StartupNextInstanceEventArgs e)
        {
            try
            {
                RestoreApplication();
            }
            catch
            {
            }
        }
        /// <summary>
        /// Close goes through OnClosing, so during a scan this hides the window to the tray instead
        /// of exiting.
        /// </summary>
        private void ExitMenuItem_Click(object sender, EventArgs e)
        {
            try
            {
                Close();
            }
            catch (Exception ex)
            {
                ShowError(ex);
            }
        }
        #endregion

        #region Device Management...
        /// <summary>
        /// Device choice priority: the name saved in the settings comes first, then the system
        /// default device, then the first device in the list. Only the settings match can replace a
        /// choice already made in the loop.
        /// </summary>
        private void LoadDevices()
        {
            // The selection is reset first, so a device removed since the last call cannot stay
            // selected.
            _scannerDevice = null;
            List<string> deviceNames = new List<string>();
            // Without TWAIN or attached devices, the name list stays empty and the method stops at
            // the "(No Scanners)" check below.
            if (_twainAcquisition.SystemHasTwain && _twainAcquisition.Devices.Count > 0)
            {
                // Example: with devices A, B and C, where B is the system default and the settings
                // name C, the loop picks B at the second device and C replaces it at the third. If
                // the settings name nothing that is attached, B stays selected.
                string defaultName = _twainAcquisition.Devices.Default.Identity.ProductName;

                foreach (Device d in _twainAcquisition.Devices)
                {
                    //Select matching name in settings file over anything else
                    if (d.Identity.ProductName == AppConfig.Get().SelectedDeviceName)
                    {
                        _scannerDevice = d;
                    }
                    //Device matches system default, select it if a "config" device is not already selected
                    else if (_scannerDevice == null && d.Identity.ProductName == defaultName)
                    {
                        _scannerDevice = d;
                    }

                    deviceNames.Add(d.Identity.ProductName);
                }

                //If nothing is still selected, default to first device
                if (_scannerDevice == null)
                {
                    _scannerDevice = _twainAcquisition.Devices[0];
                }
            }

            // The menu is cleared before being refilled, so repeated calls do not duplicate
            // entries.
            ScannersDropDownBtn.DropDownItems.Clear();

            if (deviceNames.Count == 0)
            {
                ScannersDropDownBtn.Text = "(No Scanners)";
                return;
            }

            if (_scannerDevice != null)
            {
                // SelectDevice also writes the chosen name into AppConfig, but it is not saved to
                // disk here.
                SelectDevice(_scannerDevice.Identity.ProductName);
            }

            ToolStripMenuItem deviceItem;
            foreach (string name in deviceNames)
            {
                deviceItem = new ToolStripMenuItem(name);
                // The Tag holds the product name that SelectScannerItem_Click passes to
                // SelectDevice.
                deviceItem.Tag = name;
                deviceItem.Image = ScannersDropDownBtn.Image;
                deviceItem.Click += SelectScannerItem_Click;
                ScannersDropDownBtn.DropDownItems.Add(deviceItem);
            }
        }
        /// <summary>
        /// Device changes are refused unless the form is Idle. The InvalidOperationException is
        /// reported through ShowError.
        /// </summary>
        private void SelectScannerItem_Click(object sender, EventArgs e)
        {
            try
            {
                if (CurrentState != States.Idle)
                    throw new InvalidOperationException();

                using (BeginWait())
                {
                    ToolStripMenuItem deviceMenuItm = sender as ToolStripMenuItem;
                
                    // Settings are saved only when the name matched a device that is currently
                    // attached.
                    if (SelectDevice(deviceMenuItm.Tag.ToString()))
                    {
                        AppConfig.Save();
                    }
                }
            }
            catch (Exception ex)
            {
                ShowError(ex);
            }
        }
        #endregion

        #region DB Selection...
        /// <summary>
        /// The database selector is hidden when there is at most one database, or none is selected.
        /// In that case the only available database is used without showing a choice.
        /// </summary>
        private void LoadDatabases()
        {
            // The selection is fixed before the visibility test below reads SelectedDatabase.
            AppConfig.Get().FixSelectedDatabase();

            // Example: with one registered database, or with two and none selected, the label,
            // button and separator are all hidden. With two or more and one selected, the menu is
            // rebuilt.
            if (AppConfig.Get().RegisteredDatabases.Count <= 1 || AppConfig.Get().SelectedDatabase == null)
            {
                DBToolstripLabel.Visible = false;
                DBDropDownBtn.Visible = false;
                DBSepToolstripItem.Visible = false;
            }
            else
            {
                // The existing database entries are cleared before rebuilding, so switching
                // databases does not add duplicate entries.
                DBContextMenu.ClearSearchMenuItems();

                DatabaseSearchTargetMenuItem dbItem;
                foreach (LoginInfo loginInfo in AppConfig.Get().RegisteredDatabases)
                {
                    dbItem = new DatabaseSearchTargetMenuItem(loginInfo);
                    dbItem.Click += dbItem_Click;
                    // Only the entry for the selected database is shown as checked. Rebuilding the
                    // menu after each selection moves the check mark.
                    dbItem.Checked  = (loginInfo == AppConfig.Get().SelectedDatabase);
                    DBContextMenu.Items.Add(dbItem);
                }

                if (AppConfig.Get().RegisteredDatabases.Count == 0)
                {
                    DBDropDownBtn.Text = "(No Databases)";
                }
                else if (AppConfig.Get().SelectedDatabase == null)
                {
                    DBDropDownBtn.Text = "(Select)";
                }
                else
                {
                    DBDropDownBtn.Text = AppConfig.Get().SelectedDatabase.Database.Name;
                }
                DBToolstripLabel.Visible = true;
                DBDropDownBtn.Visible = true;
                DBSepToolstripItem.Visible = true;
            }

            // The pending list is reloaded on every call, including after a database switch or
            // registration.
            RefreshPendingBatches();
        }

        /// <summary>
        /// The new selection is held in AppConfig memory only. It reaches disk when a later handler
        /// saves the settings or when the form closes.
        /// </summary>
        private void dbItem_Click(object sender, EventArgs e)
        {
            DatabaseSearchTargetMenuItem dbItem;

            try
            {
                using (BeginWait())
                {
                    dbItem = (DatabaseSearchTargetMenuItem)sender;
                    AppConfig.Get().SelectedDatabase = dbItem.LoginInfo;
                    LoadDatabases();
                    // Re-assigning the current state re-evaluates the Start button, which requires
                    // a selected database.
                    CurrentState = CurrentState;
                }
            }
            catch (Exception ex)
            {
                ShowError(ex);
            } 
        }
        #endregion

        #region Scan Batches...
        /// <summary>
        /// Each batch type becomes one item in the Start drop-down. If there are none, the Start
        /// button stays disabled in Idle.
        /// </summary>
        private void LoadScanBatchTypes()
        {
            StartScanBatchBtn.DropDownItems.Clear();

            ToolStripMenuItem btItem;
            foreach (ScanBatchType batchType in ScanBatchTypes.All)
            {
                btItem = new ToolStripMenuItem(batchType.Description.Value);
                btItem.Click += batchTypeItem_Click;
                // The Tag carries the ScanBatchType that batchTypeItem_Click reads back to start
                // the scan.
                btItem.Tag = batchType;
                StartScanBatchBtn.DropDownItems.Add(btItem);
            }
        }
        /// <summary>
        /// A scan starts only from Idle, with a selected database and a menu item that carries a
        /// ScanBatchType. Errors from StartScanBatch, including its rethrown setup failures, are
        /// shown here.
        /// </summary>
        private void batchTypeItem_Click(object sender, EventArgs e)
        {
            try
            {
                if (CurrentState != States.Idle)
                    throw new InvalidOperationException();

                AppConfig.Get().FixSelectedDatabase();
                if (AppConfig.Get().SelectedDatabase == null)
                {
                    throw new ApplicationException("Database not selected or system not activated.");
                }

                ToolStripMenuItem btItem = sender as ToolStripMenuItem;
                if (btItem != null)
                {
                    using (BeginWait())
                    {
                        ScanBatchType batchType = btItem.Tag as ScanBatchType;
                        if (batchType != null)
                        {
                            // The current duplex choice is read once here and fixed for the whole
                            // batch.
                            StartScanBatch(AppConfig.Get().SelectedDatabase.Database, batchType, _duplexEnabled);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                ShowError(ex);
            }
        }
        #endregion

        #region Device Handling...
        /// <summary>
        /// Returns true after selecting a matching device, or for an empty name, which only sets
        /// the "(None)" text and leaves _scannerDevice unchanged. Returns false when no attached
        /// device has that name, leaving the previous device and button text in place.
        /// </summary>
        private bool SelectDevice(string deviceName)
        {
            //If device name cannot be resolved, defualt to null selection.
            if (String.IsNullOrEmpty(deviceName))
            {
                ScannersDropDownBtn.Text = "(None)";
                return true;
            }

            foreach (Device d in _twainAcquisition.Devices)
            {
                // The first device with a matching product name wins, so for duplicate names the
                // earlier device is used.
                if (d.Identity.ProductName == deviceName)
                {
                    _scannerDevice = d;
                    AppConfig.Get().SelectedDeviceName = _scannerDevice.Identity.ProductName;
                    ScannersDropDownBtn.Text = (_scannerDevice.Identity.ProductName);
                    return true;
                }
            }
            return false;
        }
        /// <summary>
        /// Returns the stored scanner settings for the selected device. Both this method and
        /// SaveDeviceSettings go through ScannerSettings.
        /// </summary>
        private ScannerSettings LoadDeviceSettings()
        {
            return ScannerSettings.Get(_scannerDevice);
        }
        private void SaveDeviceSettings(ScannerSettings settings)
        {
            ScannerSettings.Save(settings);
        }

        /// <summary>
        /// Handles only the button part of the split button. Its compression and PDF items have
        /// their own handlers.
        /// </summary>
        private void ScannerSettingsBtn_ButtonClick(object sender, EventArgs e)
        {
            try
            {
                if (CurrentState != States.Idle)
                    throw new InvalidOperationException();
                
                if (_scannerDevice == null)
                    throw new ApplicationException("A scanner is not selected.");

                using (BeginWait())
                {
                    // All device work below runs inside this using block, so it ends even when one
                    // of the checks throws.
                    using (new ScannerOpenState(_scannerDevice))
                    {
                        if (!_scannerDevice.EnableInterfaceOnly)
                            throw new ApplicationException("This device does not support a configuration user interface.");

                        // Settings are read before the device's own dialog opens and written back
                        // only when ShowUserInterface returns true.
                        ScannerSettings curSettings = LoadDeviceSettings();

                        if (_scannerDevice.ShowUserInterface())
                        {
                            SaveDeviceSettings(curSettings);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                ShowError(ex);
            }
        }

        #endregion

        #region Scanning Operation...
        /// <summary>
        /// Toggles between the two scanning states and updates the button's text and image. Outside
        /// a scan it reports an InvalidOperationException.
        /// </summary>
        private void PauseScanningBtn_Click(object sender, EventArgs e)
        {
            try
            {
                if (CurrentState == States.Scanning)
                    CurrentState = States.ScanningPaused;
                else if (CurrentState == States.ScanningPaused)
                    CurrentState = States.Scanning;
                else
                    throw new InvalidOperationException();
            }
            catch (Exception ex)
            {
                ShowError(ex);
            }
        }
        /// <summary>
        /// Sets up the device, attaches the event handlers and starts a non-modal acquire. Every
        /// later step runs in the controller events.
        /// </summary>
        private void StartScanBatch(GALLENEXDatabase database, ScanBatchType batchType, bool duplexEnabled)
        {
            // The batch is saved before the scanner is opened so that image files have a batch
            // record to belong to. If setup fails, the catch block deletes it. If the application
            // dies mid-scan, the batch stays in the Created state and CheckForProblemBatches
            // recovers it at the next start.
            ScanBatch scanBatch = ScanBatches.Create(database, batchType);
            ScanBatches.Save(scanBatch);
            // This is set before the acquire starts, because FileTransfer and ImageAcquired build
            // their file paths from this batch.
            _currentScanBatch = scanBatch;

            // This stays true on every path in the method, so any failure during setup is always
            // rethrown to the caller once the batch has been cleaned up.
            bool reThrowEx = true;

            _scannerDevice.Open();
            try
            {
                _currentScanSettings = LoadDeviceSettings();

                // Setting TWSX_FILE first and TWSX_FILE2 second acts as a fallback: a device that
                // rejects FILE2 keeps FILE, so either value counts as file transfer in the check
                // below.
                _scannerDevice.TransferMethod = TwainTransferMethod.TWSX_FILE;
                _scannerDevice.TransferMethod = TwainTransferMethod.TWSX_FILE2;

                if (_scannerDevice.TransferMethod != TwainTransferMethod.TWSX_FILE
                    && _scannerDevice.TransferMethod != TwainTransferMethod.TWSX_FILE2)
                {
                    throw new ApplicationException("The current device does not support scanning to a file.");
                }

                //Configure the device...
                _scannerDevice.AutoScan = true;
                // A TransferCount of -1 keeps the scanner acquiring until the feeder is empty
                // instead of stopping after a fixed number of pages.
                _scannerDevice.TransferCount = -1;
                // When the device can show its own interface, it is hidden during acquisition so
                // pages are taken without user input.
                _scannerDevice.HideInterface = _scannerDevice.EnableInterfaceOnly;
                // The document feeder is switched on with auto-feed, so pages are pulled in one
                // after another without a prompt for each sheet.
                _scannerDevice.DocumentFeeder.Enabled = true;
                _scannerDevice.DocumentFeeder.AutoFeed = true;
                // For example, a batch type described as Invoices gives the caption "Scanning
                // Invoices".
                _scannerDevice.Caption = "Scanning " + scanBatch.BatchType.Description.Value;
                _scannerDevice.ModalAcquire = false;
                // DuplexEnabled is written only when the device reports duplex support, because
                // setting it on a simplex device would fail.
                if (_scannerDevice.Duplex != DuplexMode.None)
                {
                    _scannerDevice.DuplexEnabled = duplexEnabled;
                }

                // Some devices reject this property. A failure here must not abort the scan, so it
                // is ignored.
                try
                {
                    // Progress is shown only when the device cannot show its own interface.
                    _scannerDevice.DisplayProgressIndicator = !_scannerDevice.EnableInterfaceOnly;
                }
                catch
                {
                }

                //Determine output format...
                if (!(SetSpiffFormat() || SetJpegFormat() || SetTiffFormat() || SetPngFormat() || SetBmpFormat()))
                    throw new ApplicationException("The scanner does not support any known file formats.");

                // Assigning the controller hooks up the acquisition events. This has to happen
                // before Acquire, or the first transfers would go unhandled.
                ScanController = _scannerDevice.Controller;
                // The cancel flag and the page counter are reset before Acquire because the event
                // handlers read both of them as soon as transfers begin.
                _scanCanceled = false;
                _scanCount = 0;
                // The state is set before Acquire so that the toolbar is already locked when the
                // first events arrive.
                CurrentState = States.Scanning;
                _scannerDevice.Acquire();
                // Acquire is non-modal (ModalAcquire is false). The rest of the scan is driven by
                // the controller events, so this method returns while scanning is still in
                // progress.
                Application.DoEvents();
            }
            catch
            {
                // The close is best effort. A failure here must not hide the original exception
                // that is about to be rethrown.
                try
                {
                    // The device is closed here because it was opened before the try.
                    _scannerDevice.Close();
                }
                catch
                {
                }

                // Detaching the controller keeps a failed start from sending events into a later
                // batch.
                ScanController = null;
                // The batch record saved at the top of the method is removed, so a failed start
                // leaves no empty batch behind.
                ScanBatches.Delete(scanBatch);
                // Returning to Idle turns the Start, device and database controls back on.
                CurrentState = States.Idle;

                if (reThrowEx)
                    throw;
            }
        }
        /// <summary>
        /// Format probes are tried in the order Spiff, JPEG, TIFF, PNG, BMP. The first one that
        /// returns true ends the chain, so a device that accepts SPIFF never tries TIFF.
        /// </summary>
        private bool SetTiffFormat()
        {
            // TiffMulti is set first and Tiff second, so a device that rejects single-page TIFF
            // still ends up on multi-page TIFF. Multi-page files are split into pages after the
            // scan in ProcessScannedImages.
            _scannerDevice.FileFormat = SourceImageFormat.TiffMulti;
            _scannerDevice.FileFormat = SourceImageFormat.Tiff;

            // The format is read back after setting it, so the device decides whether either TIFF
            // value was kept.
            if (_scannerDevice.FileFormat == SourceImageFormat.Tiff
                || _scannerDevice.FileFormat == SourceImageFormat.TiffMulti)
            {
                // The compression modes are assigned from least to most preferred, so the last one
                // the device accepts stays in effect. The device's result is not read back,
                // because any TIFF compression is acceptable here.
                _scannerDevice.Compression = CompressionMode.Group4;
                _scannerDevice.Compression = CompressionMode.Group3_2D;
                _scannerDevice.Compression = CompressionMode.Lzw;
                _scannerDevice.Compression = CompressionMode.Jbig;

                return true;
            }
            return false;
        }
        /// <summary>
        /// Each format probe sets FileFormat and reads it back. A device that keeps some other
        /// value makes the method return false, and the next probe runs.
        /// </summary>
        private bool SetSpiffFormat()
        {
            _scannerDevice.FileFormat = SourceImageFormat.Spiff;

            if (_scannerDevice.FileFormat == SourceImageFormat.Spiff)
            {
                // Jbig is assigned after Jpeg, so it replaces Jpeg only on devices that accept it.
                _scannerDevice.Compression = CompressionMode.Jpeg;
                _scannerDevice.Compression = CompressionMode.Jbig;


                return true;
            }
            return false;
        }
        /// <summary>
        /// JFIF output is always paired with JPEG compression.
        /// </summary>
        private bool SetJpegFormat()
        {
            _scannerDevice.FileFormat = SourceImageFormat.Jfif;

            if (_scannerDevice.FileFormat == SourceImageFormat.Jfif)
            {
                _scannerDevice.Compression = CompressionMode.Jpeg;

                // A fixed quality of 25 keeps scanned JPEG files small. This value is separate
                // from the JpegCompressionLevel setting, which applies only to the later
                // conversion step.
                _scannerDevice.JpegQuality = 25;

                return true;
            }
            return false;
        }
        /// <summary>
        /// PNG output uses PNG compression.
        /// </summary>
        private bool SetPngFormat()
        {
            _scannerDevice.FileFormat = SourceImageFormat.Png;

            if (_scannerDevice.FileFormat == SourceImageFormat.Png)
            {
                _scannerDevice.Compression = CompressionMode.Png;

                return true;
            }
            return false;
        }
        /// <summary>
        /// BMP is the last format tried. If it is also refused, StartScanBatch throws its "no known
        /// file formats" error.
        /// </summary>
        private bool SetBmpFormat()
        {
            _scannerDevice.FileFormat = SourceImageFormat.Bmp;

            if (_scannerDevice.FileFormat == SourceImageFormat.Bmp)
            {
                _scannerDevice.Compression = CompressionMode.BitFields;

                return true;
            }
            return false;
        }
        #endregion

        #region Scan Controller...
        /// <summary>
        /// Changing the controller always unsubscribes the old one first. This stops a finished or
        /// cancelled scan from raising events into the next batch. Setting it to null detaches
        /// every handler.
        /// </summary>
        private TwainController ScanController
        {
            // Read by the failure path and by the processing steps, which set it to null to stop
            // events.
            get { return _scanController; }
            set
            {
                // Re-assigning the same controller changes nothing, so its handlers are never
                // attached twice.
                if (value != _scanController)
                {
                    if (_scanController != null)
                    {
                        _scanController.AcquireFinished -= _scanController_AcquireFinished;
                        _scanController.ImageAcquired -= _scanController_ImageAcquired;
                        _scanController.FileTransfer -= _scanController_FileTransfer;
                        _scanController.AcquireCanceled -= _scanController_AcquireCanceled;
                        _scanController.TwainException -= _scanController_TwainException;
                    }

                    _scanController = value;

                    if (_scanController != null)
                    {
                        _scanController.AcquireFinished += _scanController_AcquireFinished;
                        _scanController.ImageAcquired += _scanController_ImageAcquired;
                        _scanController.FileTransfer += _scanController_FileTransfer;
                        _scanController.AcquireCanceled += _scanController_AcquireCanceled;
                        _scanController.TwainException += _scanController_TwainException;
                    }
                }
            }
        }
        /// <summary>
        /// The controller events can arrive on a thread other than the UI thread. CancelScan
        /// marshals itself to the UI thread before it touches any controls.
        /// </summary>
        private void _scanController_TwainException(object sender, AsynchronousExceptionEventArgs e)
        {
            // The device is closed before cancelling, and CancelScan shows the exception from the
            // event arguments.
            _scannerDevice.Close();
            CancelScan(true, e.Exception);
        }
        private void _scanController_AcquireCanceled(object sender, EventArgs e)
        {
            // The device is closed here as well, and CancelScan runs without an error to show.
            _scannerDevice.Close();
            CancelScan(true, null);
        }
        /// <summary>
        /// CancelScan acts only while scanning or paused, so a second cancel, or a late controller
        /// event after the batch is finished, is ignored. Even a cancelled batch is still saved as
        /// Pending with whatever pages were already captured.
        /// </summary>
        private void CancelScan(bool twainCancel, Exception scanningEx)
        {
            // Called from controller event threads and from the thread-pool processing. The
            // BeginInvoke call returns at once, so the caller does not wait for the cancel to
            // finish.
            if (InvokeRequired)
            {
                CancelScanHandler handler = CancelScan;
                BeginInvoke(handler, twainCancel, scanningEx);
                return;
            }
            try
            {
                if (CurrentState == States.Scanning || CurrentState == States.ScanningPaused)
                {
                    // The window is brought back from the tray first, so the error dialog and the
                    // review form are visible.
                    RestoreApplication();
                    if (scanningEx != null)
                        ShowError(scanningEx);
                    // This flag is set before FinishScanBatch so that any transfer events still
                    // arriving are told to cancel instead of writing more files.
                    _scanCanceled = true;                
                    // FinishScanBatch reaches this point on the UI thread, so it runs directly,
                    // not through BeginInvoke.
                    FinishScanBatch();
                }
            }
            catch (Exception ex)
            {
                ShowError(ex);
            }
        }
        /// <summary>
        /// Here the scanner writes the file itself, so only the target path is supplied. The file
        /// name uses the running page count, for example the fourth page becomes Scan003 plus the
        /// format's extension. The count only goes up in ImageAcquired.
        /// </summary>
        private void _scanController_FileTransfer(object sender, FileTransferEventArgs e)
        {
            // After a cancel, the scanner is told to stop instead of being given a file name.
            if (_scanCanceled)
            {
                e.CancelPending = true;
            }
            else
            {
                // The file format comes from the device settings that the format probes left in
                // place, so the extension matches what the scanner writes.
                e.FileFormat = _scannerDevice.FileFormat;
                e.FileName = ScanBatches.CreateImageFilePath(AppConfig.Get(), _currentScanBatch,
                    String.Format("Scan{0:000}{1}", _scanCount, Globals.GetImageExtension(e.FileFormat)));
                // Each file path and format is logged, so the ScanLog entries list every page file
                // in order.
                ScanLog.Write(LogCategory, "New File", "{0}: {1}",  e.FileName, e.FileFormat.ToString());
            }
        }
        /// <summary>
        /// Saves a page that arrived as an image object. Any exception is logged rather than shown,
        /// so one bad page does not end the scan, but it also skips the increment, so the next page
        /// reuses that number.
        /// </summary>
        private void _scanController_ImageAcquired(object sender, AcquireEventArgs e)
        {
            try
            {
                if (_scanCanceled)
                {
                    e.CancelPending = true;
                }
                else
                {
                    //We save the image only if we do not have a file name from the data transfer event...
                    if (String.IsNullOrEmpty(e.FileName) && e.Image != null)
                    {
                        // Example: with _scanCount at 0 and a PNG image, the name is Scan000
                        // followed by the extension Globals returns for that image.
                        string imageFile = ScanBatches.CreateImageFilePath(AppConfig.Get(), _currentScanBatch,
                            String.Format("Scan{0:000}{1}", _scanCount, Globals.GetImageExtension(e.Image)));

                        e.Image.Save(imageFile);
                    }

                    // The counter goes up for every acquired page, whether or not a file was saved
                    // here, so file names stay in step with the page order.
                    _scanCount++;
                    SetStatusText(string.Format("Scanning...Acquired image count: {0}", _scanCount));
                }
            }
            catch (Exception ex)
            {
                ScanLog.Write(LogCategory, "_scanController_ImageAcquired", ex);
            }
        }
        /// <summary>
        /// The device is closed before processing starts, and the log entry is written after the
        /// work has been queued.
        /// </summary>
        private void _scanController_AcquireFinished(object sender, EventArgs e)
        {
            _scannerDevice.Close();
            ProcessScanBatchImages();
            ScanLog.Write(LogCategory, "Acquire Finished");
        }
        /// <summary>
        /// This runs on the UI thread to update controls, then moves the slow image work to the
        /// thread pool so the window stays responsive. The controller is detached in every case, so
        /// no late events arrive during processing.
        /// </summary>
        private void ProcessScanBatchImages()
        {
            // Posts itself to the UI thread when called from a controller event thread.
            if (InvokeRequired)
            {
                BeginInvoke(new FinishScanBatchHandler(ProcessScanBatchImages));
                return;
            }

            try
            {
                using (BeginWait())
                {
                    // Cancel is disabled while processing runs, so the user cannot finish the
                    // batch while background work is still changing its files.
                    CancelScanningBtn.Enabled = false;

                    SetStatusText("Processing scanned images...");

                    ThreadPool.QueueUserWorkItem(ProcessScannedImages);
                }
            }
            catch (Exception ex)
            {
                ShowError(ex);
                // If queuing the background work fails, the batch is left as it is on disk, still
                // in the Created state, and the form returns to Idle.
                _currentScanBatch = null;
                CurrentState = States.Idle;
            }
            finally
            {
                // Whether queuing succeeded or failed, the controller is detached at this point,
                // so processing sees no further transfer events.
                ScanController = null;
            }
        }
        /// <summary>
        /// This runs on a thread-pool thread. SetStatusText and FinishScanBatch both marshal back
        /// to the UI thread on their own.
        /// </summary>
        private void ProcessScannedImages(object state)
        {
            try
            {
                // Both steps below work only on files in this batch's image directory.
                string batchImgDir = ScanBatches.GetBatchImageDirectory(AppConfig.Get(), _currentScanBatch);

                //Expand multi-page tiffs if any exist
                SetStatusText("Looking for multi-page TIFF files...");
                // Multi-page TIFFs are expanded before the JPEG conversion step so that each page
                // becomes its own file that can be converted. A file that fails to expand is
                // skipped and left as it is.
                foreach (string imgFile in Directory.GetFiles(batchImgDir))
                {
                    // Only files that Globals recognizes as TIFF are passed to the expansion step.
                    if (Globals.IsTiffFile(imgFile))
                    {
                        SetStatusText(String.Format("Processing TIFF file {0}", Path.GetFileName(imgFile)));
                        try { Globals.ExpandMultipageImage(imgFile); }
                        catch { }
                    }
                }

                //Convert to JPEG if indicated in settings.
                if (AppConfig.Get().ConvertScannedImagesToJpeg)
                {
                    SetStatusText("Converting files to JPEG format...");
                    // The directory is read again because the expansion above may have added
                    // files. Each original is deleted only after its conversion succeeds, so a
                    // failed conversion keeps the original image.
                    foreach (string imgFile in Directory.GetFiles(batchImgDir))
                    {
                        // Files that are already compressed are left alone. Everything else is
                        // converted with the configured JPEG level.
                        if (!Globals.IsCompressedFile(imgFile))
                        {
                            SetStatusText(String.Format("Processing non-JPEG file {0}", Path.GetFileName(imgFile)));
                            try
                            {
                                Globals.ConvertFileToJpeg(imgFile, AppConfig.Get().JpegCompressionLevel);
                                // The original is deleted only after ConvertFileToJpeg returns.
                                File.Delete(imgFile);
                            }
                            catch 
                            { 
                            }
                        }
                    }
                }

                // FinishScanBatch posts itself to the UI thread, so this thread ends right after
                // the call.
                FinishScanBatch();
            }
            catch (Exception ex)
            {
                // On failure the state is still Scanning, so CancelScan shows the error and still
                // saves the batch as Pending with the files it already has.
                CancelScan(false, ex);
            }
        }
        /// <summary>
        /// Marks the batch Pending, adds it to the top of the list and opens it for review. The
        /// finally block always clears the batch and controller and returns to Idle, even if saving
        /// or opening fails; the controller stays until the review closes, so the scanner is still
        /// told to cancel.
        /// </summary>
        private void FinishScanBatch()
        {
            // Called from CancelScan and from the processing thread. The BeginInvoke marshals the
            // call so all control and state changes happen on the UI thread.
            if (InvokeRequired)
            {
                BeginInvoke(new FinishScanBatchHandler(FinishScanBatch));
                return;
            }

            try
            {
                using (BeginWait())
                {
                    _currentScanBatch.Status = ScanBatch.Statuses.Pending;
                    // This local is not read afterwards.
                    string batchKey = _currentScanBatch.ID.Value;
                    // The batch is saved as Pending before it is added to the list, so the list
                    // and the saved record agree.
                    ScanBatches.Save(_currentScanBatch);

                    // The window may be hidden in the tray if the user closed it during the scan.
                    RestoreApplication();
                    // Inserting at index 0 puts the new batch at the top, matching the
                    // newest-first order of the refreshed list.
                    PendingBatchListView.AddBatch(0, _currentScanBatch, true);
                    // The scan is over before the review opens, so a cancel that the scanner reports
                    // while it is open finds nothing to finish.
                    ScanBatch batch = _currentScanBatch;
                    _currentScanBatch = null;
                    CurrentState = States.Idle;
                    // The review form is modal, so the finally block below runs only after it
                    // closes.
                    OpenPendingBatch(batch);
                }
            }
            catch (Exception ex)
            {
                ShowError(ex);
            }
            finally
            {
                // Even if saving throws, the form returns to Idle and drops the batch reference,
                // so a new scan can start.
                ScanController = null;
                _currentScanBatch = null;
                CurrentState = States.Idle;
            }
        }
        /// <summary>
        /// Safe to call from any thread. Calls made off the UI thread are posted to the UI thread,
        /// and errors while setting the label are ignored so status updates cannot break scanning
        /// or processing.
        /// </summary>
        private void SetStatusText(string text)
        {
            if (InvokeRequired)
            {
                SetStatusTextHandler handler = SetStatusText;
                BeginInvoke(handler, text);
                return;
            }

            try
            {
                StatusLabel.Text = text;
            }
            catch
            {
            }
        }
        /// <summary>
        /// A user cancel passes no exception and does not close the device. The controller stays
        /// attached until FinishScanBatch detaches it, so later transfers are refused through the
        /// cancel flag.
        /// </summary>
        private void CancelScanningBtn_Click(object sender, EventArgs e)
        {
            CancelScan(false, null);
        }
        #endregion

        /// <summary>
        /// Databases are reloaded after the registration dialog closes, whatever its result, and
        /// the toolbar is refreshed for a changed selection.
        /// </summary>
        private void RegistrationMenuItem_Click(object sender, EventArgs e)
        {
            try
            {
                using (DatabaseRegistrationForm frm = new DatabaseRegistrationForm())
                {
                    frm.ShowDialog(this);
                }
                LoadDatabases();
                CurrentState = CurrentState;
            }
            catch (Exception ex)
            {
                ShowError(ex);
            }
        }

        /// <summary>
        /// Any error, including having no device selected, is ignored, so the menu item has no
        /// visible effect when there is nothing to close.
        /// </summary>
        private void CloseScannerMenuItem_Click(object sender, EventArgs e)
        {
            try
            {
                _scannerDevice.Close();
            }
            catch
            {
            }
        }

        /// <summary>
        /// Settings are written to disk only when the dialog returns OK.
        /// </summary>
        private void AppSettingsMenuItem_Click(object sender, EventArgs e)
        {
            try
            {
                using (AppSettingsForm frm = new AppSettingsForm(AppConfig.Get()))
                {
                    if (frm.ShowDialog(this) == DialogResult.OK)
                    {
                        using (BeginWait())
                        {
                            AppConfig.Save();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                ShowError(ex);
            }
        }

        #region Pending Scan Batch Handling...

        /// <summary>
        /// The batch list is loaded on a thread-pool thread. The current selection is passed along
        /// so it can be restored after the reload. Before the handle exists BeginInvoke cannot be
        /// used, so OnLoad repeats this call.
        /// </summary>
        private void RefreshPendingBatches()
        {
            // The list is emptied immediately, so old batches are not shown during the background
            // load.
            PendingBatchListView.Batches = null;
            OpenPendingBatchBtn.Enabled = false;

            // With no database selected, or before the window handle exists, the list just stays
            // empty.
            if (IsHandleCreated && AppConfig.Get().SelectedDatabase != null)
            {
                // The current selection is wrapped in an object array and restored by
                // FinishRefreshPendingBatches.
                ThreadPool.QueueUserWorkItem(RefreshPendingBatchesBackground, new object[] { PendingBatchListView.SelectedBatch });
            }
        }
        /// <summary>
        /// Runs on a thread-pool thread. A load failure is ignored and leaves batches null, which
        /// shows an empty list.
        /// </summary>
        private void RefreshPendingBatchesBackground(object state)
        {
            ScanBatch[] batches = null;
            try
            {
                batches = ScanBatches.LoadBatchList(ScanBatch.Statuses.Pending);
                // The list is reversed so that the newest batches appear first, assuming
                // LoadBatchList returns them oldest first.
                if (batches != null)
                    Array.Reverse(batches);
            }
            catch
            {
            }
            finally
            {
                // The posted state pairs the loaded array with the selection that was captured
                // before the load.
                object finishState = new object[] { batches, ((object[])state)[0] };
                // This is posted from the finally block, so the UI gets a result even when loading
                // failed, and the Open button is re-evaluated either way.
                BeginInvoke(new WaitCallback(FinishRefreshPendingBatches), finishState);
            }
        }
        /// <summary>
        /// Runs on the UI thread. The InvokeRequired branch covers any call made from another
        /// thread.
        /// </summary>
        private void FinishRefreshPendingBatches(object state)
        {
            if (InvokeRequired)
            {
                BeginInvoke(new WaitCallback(FinishRefreshPendingBatches), state);
                return;
            }

            object[] values = (object[])state;

            PendingBatchListView.Batches = (ScanBatch[])values[0];
            PendingBatchListView.SelectedBatch = ((ScanBatch)values[1]);
            // The Open button is enabled only when the restored selection still exists in the new
            // list.
            OpenPendingBatchBtn.Enabled = (PendingBatchListView.SelectedBatch != null);
        }
        private void PendingBatchListView_SelectedBatchChanged(object sender, EventArgs e)
        {
            OpenPendingBatchBtn.Enabled = (PendingBatchListView.SelectedBatch != null);
        }
        private void OpenPendingBatchBtn_Click(object sender, EventArgs e)
        {
            if (PendingBatchListView.SelectedBatch != null)
            {
                OpenPendingBatch(PendingBatchListView.SelectedBatch);
            }
        }
        /// <summary>
        /// Also wired to the list's Enter key event. The batch opens only when the form is Idle, so
        /// a running scan cannot be interrupted by a review.
        /// </summary>
        private void PendingBatchListView_BatchDoubleClick(object sender, BatchListView.BatchEventArgs e)
        {
            //Only if we are not busy/waiting...
            if (CurrentState != States.Idle)
                return;

            OpenPendingBatch(e.Batch);
        }
        /// <summary>
        /// Shows the review form modally, with this form as its owner. Errors are shown, not
        /// thrown, so callers such as FinishScanBatch carry on afterwards.
        /// </summary>
        private void OpenPendingBatch(ScanBatch batch)
        {
            try
            {
                using (ScanBatchForm frm = new ScanBatchForm(this, batch))
                {
                    frm.ShowDialog(this);
                }
            }
            catch (Exception ex)
            {
                ShowError(ex);
            }
        }

        /// <summary>
        /// Only a right click on a batch, while the form is Idle, opens the context menu.
        /// </summary>
        private void PendingBatchListView_BatchClick(object sender, BatchListView.BatchMouseEventArgs e)
        {
            try
            {
                if (CurrentState != States.Idle)
                    return;
                
                if (e.Batch != null && e.Button == MouseButtons.Right)
                {
                    // The clicked batch is kept in the menu's Tag, because Accept and Delete have
                    // no other way to know which batch was clicked.
                    PendingBatchMenu.Tag = e.Batch;
                    PendingBatchMenu.Show(PendingBatchListView, e.X, e.Y);
                }
            }
            catch (Exception ex)
            {
                ShowError(ex);
            }
        }

        /// <summary>
        /// The Tag set by the right click identifies the batch. A missing or non-batch Tag does
        /// nothing.
        /// </summary>
        private void AcceptBatchMenuItem_Click(object sender, EventArgs e)
        {
            try
            {
                using (BeginWait())
                {
                    ScanBatch batch = PendingBatchMenu.Tag as ScanBatch;
                    if (batch != null)
                    {
                        AcceptBatch(batch);
                    }
                }
            }
            catch (Exception ex)
            {
                ShowError(ex);
            }
        }

        /// <summary>
        /// Deleting from the context menu always asks for confirmation.
        /// </summary>
        private void DeleteBatchMenuItem_Click(object sender, EventArgs e)
        {
            try
            {
                using (BeginWait())
                {
                    ScanBatch batch = PendingBatchMenu.Tag as ScanBatch;
                    if (batch != null)
                    {
                        DeleteBatch(batch, true);
                    }
                }
            }
            catch (Exception ex)
            {
                ShowError(ex);
            }
        }

        /// <summary>
        /// Saves the batch and refreshes its row in the pending list. This is a public entry point
        /// on the form.
        /// </summary>
        public void SaveBatch(ScanBatch batch)
        {
            ScanBatches.Save(batch);
            PendingBatchListView.UpdateBatch(batch, true);
        }
        /// <summary>
        /// The batch is read again from disk and checked before it is accepted, because the
        /// background service may have moved or changed it since the list was loaded.
        /// </summary>
        public void AcceptBatch(ScanBatch batch)
        {
            ScanBatch curval = ScanBatches.LoadBatch(batch.Database, batch.ID.Value);
            if (curval == null)
                throw new ApplicationException("The batch was not found on disk. It may have been moved or deleted.");
            if (curval.Status != ScanBatch.Statuses.Pending)
                throw new ApplicationException(
                    String.Format("The batch has the status of {0} and cannot be accepted.", curval.Status.ToString()));
            
            // The status is set on the caller's instance, not on the freshly loaded copy, so the
            // caller's other changes are saved with it.
            batch.Status = ScanBatch.Statuses.Accepted;
            ScanBatches.Save(batch);
            // An accepted batch is no longer pending, so it leaves the list.
            PendingBatchListView.RemoveBatch(batch);
        }
        /// <summary>
        /// Refreshes the row of a batch whose database has changed. Nothing is saved here.
        /// </summary>
        public void DatabaseChanged(ScanBatch batch)
        {
            PendingBatchListView.UpdateBatch(batch, true);
        }
        /// <summary>
        /// Returns false only when the user cancels the prompt. As with accepting, only a batch
        /// that is still Pending on disk can be deleted.
        /// </summary>
        public bool DeleteBatch(ScanBatch batch, bool promptConfirm)
        {
            // The checks run before the prompt, so the user is never asked to confirm a delete
            // that would fail.
            ScanBatch curval = ScanBatches.LoadBatch(batch.Database, batch.ID.Value);
            if (curval == null)
                throw new ApplicationException("The batch was not found on disk. It may have been moved or deleted.");
            if (curval.Status != ScanBatch.Statuses.Pending)
                throw new ApplicationException(
                    String.Format("The batch has the status of {0} and cannot be deleted.", curval.Status.ToString()));
            
            if (promptConfirm && MessageBox.Show((
                "Are you sure you want to delete this scanned batch and all of the associated images?"
                + Environment.NewLine + Environment.NewLine + "Click 'OK' to delete the batch or 'Cancel' to keep it."), "Delete Batch?",
                MessageBoxButtons.OKCancel, MessageBoxIcon.Warning) == DialogResult.Cancel)
            {
                // The dialog has only OK and Cancel, and closing it with the window button also
                // gives Cancel, so that counts as keeping the batch.
                return false;
            }
            
            // The batch is removed from disk first and from the list only after that call returns.
            ScanBatches.Delete(batch);
            PendingBatchListView.RemoveBatch(batch);
            return true;
        }

        /// <summary>
        /// Converts the registered logins to their databases. An empty array does nothing.
        /// </summary>
        private void CheckForProblemBatches(LoginInfo[] logins)
        {
            if (logins.Length > 0)
            {
                GALLENEXDatabase[] databases = new GALLENEXDatabase[logins.Length];
                for (int i = 0; i < logins.Length; i++)    
                    databases[i] = logins[i].Database;

                CheckForProblemBatches(databases);
            }
        }
        /// <summary>
        /// Checks for batches left in the created state. Batches without image files are deleted,
        /// the others are moved to the pending state. Errors are skipped silently.
        /// </summary>
        private void CheckForProblemBatches(GALLENEXDatabase[] databases)
        {
            // Each database and each batch has its own try block, so one bad database or batch
            // does not stop the others from being recovered.
            foreach (GALLENEXDatabase db in databases)
            {
                try
                {
                    foreach (ScanBatch batch in ScanBatches.LoadBatchList(db, ScanBatch.Statuses.Created))
                    {
                        try
                        {
                            FileInfo[] images = ScanBatches.GetBatchImageFilePaths(AppConfig.Get(), batch);
                            // Example: a Created batch with no image files, left by a scan that
                            // never acquired a page, is deleted, while one with three images
                            // becomes Pending and shows in the list.
                            if (images == null || images.Length == 0)
                            {
                                ScanBatches.Delete(batch);
                            }
                            else
                            {
                                batch.Status = ScanBatch.Statuses.Pending;
                                ScanBatches.Save(batch);
                            }
                        }
                        catch
                        {
                        }
                    }
                }
                catch
                {
                }
            }
        }

        #endregion

        /// <summary>
        /// With no database selected the button does nothing. The imported batch is added at the
        /// top of the list and opened for review, like a new scan.
        /// </summary>
        private void ImportBatchBtn_Click(object sender, EventArgs e)
        {
            try
            {
                if (AppConfig.Get().SelectedDatabase == null)
                    return;

                using (BatchImportForm form = new BatchImportForm(AppConfig.Get().SelectedDatabase.Database))
                {
                    if (form.ShowDialog(this) == DialogResult.OK)
                    {
                        PendingBatchListView.AddBatch(0, form.Batch, true);
                        OpenPendingBatch(form.Batch);
                    }
                }
            }
            catch (Exception ex)
            {
                ShowError(ex);
            }
        }

        /// <summary>
        /// The upload runs on the UI thread inside the wait scope, so the window does not respond
        /// until Transmit returns.
        /// </summary>
        private void UploadNowMenuItem_Click(object sender, EventArgs e)
        {
            try 
            {
                using (BeginWait())
                {
                    Server.Transmit(AppConfig.Get());
                }
            } 
            catch (Exception ex) 
            {
                ShowError(ex);
            }
        }

        /// <summary>
        /// The dialog is filled from AppConfig and copies its values back only on OK, then saves
        /// them.
        /// </summary>
        private void CompressionSettingsMenuItem_Click(object sender, EventArgs e)
        {
            try
            {
                using (CompressionSettingsForm frm = new CompressionSettingsForm())
                {
                    frm.ConvertScannedToJpeg = AppConfig.Get().ConvertScannedImagesToJpeg;
                    frm.ConvertImportedToJpeg = AppConfig.Get().ConvertImportedImagesToJpeg;
                    // An invalid stored level is ignored, and the form keeps its own default
                    // value.
                    try { frm.JpegCompressionLevel = AppConfig.Get().JpegCompressionLevel; }
                    catch { }
                    if (frm.ShowDialog() == DialogResult.OK)
                    {
                        AppConfig.Get().ConvertScannedImagesToJpeg = frm.ConvertScannedToJpeg;
                        AppConfig.Get().ConvertImportedImagesToJpeg = frm.ConvertImportedToJpeg;
                        AppConfig.Get().JpegCompressionLevel = frm.JpegCompressionLevel;
                        AppConfig.Save();
                    }
                }
            }
            catch (Exception ex)
            {
                ShowError(ex);
            }
        }

        /// <summary>
        /// The dialog edits a clone, so Cancel leaves the stored PDF settings unchanged. On OK the
        /// edited copy replaces them.
        /// </summary>
        private void PdfConvSettingsMenuItem_Click(object sender, EventArgs e)
        {
            try
            {
                using (PdfSettingsForm frm = new PdfSettingsForm())
                {
                    frm.PdfConversionSettings = AppConfig.Get().PdfConversionSettings.Clone();
                    if (frm.ShowDialog() == DialogResult.OK)
                    {
                        AppConfig.Get().PdfConversionSettings = frm.PdfConversionSettings;
                        AppConfig.Save();
                    }
                }
            }
            catch (Exception ex)
            {
                ShowError(ex);
            }
        }

        /// <summary>
        /// The log viewer is modeless and owned by this form, so it stays open next to the main
        /// window and is not disposed here.
        /// </summary>
        private void ViewLogsMenuItem_Click(object sender, EventArgs e)
        {
            try
            {
                using (BeginWait())
                {
                    LogViewerForm viewer = new LogViewerForm(LogProvider.ResolveLogs(ApplicationDescription));
                    viewer.Show(this);
                }
            }
            catch (Exception ex)
            {
                ShowError(ex);
            }
        }

        /// <summary>
        /// The user picks a package and must confirm before the install is started.
        /// </summary>
        private void InstallUpdateMenuItem_Click(object sender, EventArgs e)
        {
            try
            {
                if (InstallPackageSelectionDialog.ShowDialog(this) != DialogResult.OK)
                    return;

                if (MessageBox.Show(this, "The current instance of the scanning agent will be replaced by the one contained in the install package selected. The scanning agent will be closed as this occurs. Do not attempt to start this process while the installation is progressing.", "Install", 
                    MessageBoxButtons.OKCancel, MessageBoxIcon.Asterisk, MessageBoxDefaultButton.Button1) == DialogResult.OK)
                {
                    // A new random id is created for each install request. The form closes right
                    // after the install starts so that the installer can replace the running
                    // files.
                    InstallerOptions opts = new InstallerOptions(Guid.NewGuid().ToString("N"), InstallPackageSelectionDialog.FileName);
                    opts.RestartUIAfterInstall = true;
                    Installer.InitiateInstall(opts);
                    // If a scan is running, OnClosing cancels this close and the form only hides
                    // to the tray.
                    Close();
                }
            }
            catch (Exception ex)
            {
                ShowError(ex);
            }
        }

        /// <summary>
        /// Only the local flag changes here. The device receives the setting at the next
        /// StartScanBatch, and only if it supports duplex.
        /// </summary>
        private void DuplexModeBtn_Click(object sender, EventArgs e)
        {
            // With no device selected, the click changes nothing.
            try
            {
                if (_scannerDevice != null)
                {
                    _duplexEnabled = !_duplexEnabled;
                    SetDuplexModeState();
                }
            }
            catch (Exception ex)
            {
                ShowError(ex);
            }
        }

        /// <summary>
        /// Both dialogs must return OK. Cancelling either one ends the action without creating a
        /// package.
        /// </summary>
        private void CreateInstallPackageMenuItem_Click(object sender, EventArgs e)
        {
            try
            {
                if (ZipFileSelectionDialog.ShowDialog(this) != DialogResult.OK)
                    return;

                if (InstallPackageSaveDialog.ShowDialog(this) != DialogResult.OK)
                    return;

                using (BeginWait())
                {
                    // The running executable's file name is passed so that the package knows which
                    // program to restart. Under Mono the process's main module is mono itself.
                    Service.InstallTools.CreateInstallPackage(
                        ZipFileSelectionDialog.FileName, 
                        InstallPackageSaveDialog.FileName, 
                        Path.GetFileName(System.Reflection.Assembly.GetEntryAssembly().Location));

                    ShowInformation("Install package file created successfully.");
                }
            }
            catch (Exception ex)
            {
                ShowError(ex);
            }
        }

        #region Windows Form Designer generated code
        /// <summary>
        /// Builds the toolbar, status strip and pending batch panel and attaches the handlers
        /// defined above. The Pause button starts hidden and disabled, the Uninstall item shares
        /// the install handler, and the list's Enter key and double click share one handler.
        /// InitTimer gets no Interval, so it fires at the Windows Forms default of 100 milliseconds
        /// once OnLoad enables it.
        /// </summary>
        private void InitializeComponent()
        {
            components = new System.ComponentModel.Container();
            ComponentResourceManager resources = new ComponentResourceManager(typeof(MainForm));
            toolStrip1 = new ToolStrip();
            DBToolstripLabel = new ToolStripLabel();
            DBDropDownBtn = new ToolStripDropDownButton();
            DBContextMenu = new SearchContextMenuStrip();
            DBSearchMenuItem = new SearchToolStripMenuItem();
            DBSepToolstripItem = new ToolStripSeparator();
            toolStripLabel1 = new ToolStripLabel();
            ScannersDropDownBtn = new ToolStripDropDownButton();
            ScannerSettingsBtn = new ToolStripSplitButton();
            CompressionSettingsMenuItem = new ToolStripMenuItem();
            PdfConvSettingsMenuItem = new ToolStripMenuItem();
            DuplexModeBtn = new ToolStripButton();
            toolStripSeparator1 = new ToolStripSeparator();
            toolStripLabel2 = new ToolStripLabel();
            StartScanBatchBtn = new ToolStripDropDownButton();
            PauseScanningBtn = new ToolStripButton();
            CancelScanningBtn = new ToolStripButton();
            toolStripDropDownButton1 = new ToolStripDropDownButton();
            RegistrationMenuItem = new ToolStripMenuItem();
            AppSettingsMenuItem = new ToolStripMenuItem();
            ViewLogsMenuItem = new ToolStripMenuItem();
            toolStripSeparator4 = new ToolStripSeparator();
            InstallUpdateMenuItem = new ToolStripMenuItem();
            toolStripSeparator2 = new ToolStripSeparator();
            CloseScannerMenuItem = new ToolStripMenuItem();
            TaskTrayIcon = new NotifyIcon(components);
            statusStrip1 = new StatusStrip();
            StatusLabel = new ToolStripStatusLabel();
            ServiceBtn = new ToolStripDropDownButton();
            InstallServiceMenuItem = new ToolStripMenuItem();
            StartServiceMenuItem = new ToolStripMenuItem();
            StopServiceMenuItem = new ToolStripMenuItem();
            UninstallSepItem = new ToolStripSeparator();
            UninstallServiceMenuItem = new ToolStripMenuItem();
            toolStripSeparator3 = new ToolStripSeparator();
            UploadNowMenuItem = new ToolStripMenuItem();
            InitTimer = new System.Windows.Forms.Timer(components);
            groupBox1 = new GroupBox();
            PendingBatchesPanel = new TableLayoutPanel();
            PendingBatchListView = new BatchListView();
            ImportBatchBtn = new Button();
            OpenPendingBatchBtn = new Button();
            PendingBatchMenu = new ContextMenuStrip(components);
            AcceptBatchMenuItem = new ToolStripMenuItem();
            DeleteBatchMenuItem = new ToolStripMenuItem();
            InstallPackageSelectionDialog = new OpenFileDialog();
            CreateInstallPackageMenuItem = new ToolStripMenuItem();
            ZipFileSelectionDialog = new OpenFileDialog();
            InstallPackageSaveDialog = new SaveFileDialog();
            toolStrip1.SuspendLayout();
            DBContextMenu.SuspendLayout();
            statusStrip1.SuspendLayout();
            groupBox1.SuspendLayout();
            PendingBatchesPanel.SuspendLayout();
            PendingBatchMenu.SuspendLayout();
            SuspendLayout();
            // 
            // toolStrip1
            // 
            toolStrip1.Items.AddRange(new ToolStripItem[] {
                DBToolstripLabel,
                DBDropDownBtn,
                DBSepToolstripItem,
                toolStripLabel1,
                ScannersDropDownBtn,
                ScannerSettingsBtn,
                DuplexModeBtn,
                toolStripSeparator1,
                toolStripLabel2,
                StartScanBatchBtn,
                PauseScanningBtn,
                CancelScanningBtn,
                toolStripDropDownButton1});
            toolStrip1.Location = new Point(0, 0);
            toolStrip1.Name = "toolStrip1";
            toolStrip1.Size = new Size(966, 25);
            toolStrip1.TabIndex = 1;
            toolStrip1.Text = "toolStrip1";
            // 
            // DBToolstripLabel
            // 
            DBToolstripLabel.Name = "DBToolstripLabel";
            DBToolstripLabel.Size = new Size(58, 22);
            DBToolstripLabel.Text = "Database:";
            // 
            // DBDropDownBtn
            // 
            DBDropDownBtn.DropDown = DBContextMenu;
            DBDropDownBtn.Image = Resources.db;
            DBDropDownBtn.ImageTransparentColor = Color.Magenta;
            DBDropDownBtn.Name = "DBDropDownBtn";
            DBDropDownBtn.Size = new Size(116, 22);
            DBDropDownBtn.Text = "(No Databases)";
            DBDropDownBtn.ToolTipText = "Select the database to use for scanning";
            // 
            // DBContextMenu
            // 
            DBContextMenu.Items.AddRange(new ToolStripItem[] {
                DBSearchMenuItem});
            DBContextMenu.Name = "DBContextMenu";
            DBContextMenu.OwnerItem = DBDropDownBtn;
            DBContextMenu.Size = new Size(153, 47);
            // 
            // DBSearchMenuItem
            // 
            DBSearchMenuItem.MinimumSize = new Size(200, 0);
            DBSearchMenuItem.Name = "DBSearchMenuItem";
            DBSearchMenuItem.SearchLabel = "Search Databases";
            DBSearchMenuItem.Size = new Size(151, 40);
            // 
            // DBSepToolstripItem
            // 
            DBSepToolstripItem.Name = "DBSepToolstripItem";
            DBSepToolstripItem.Size = new Size(6, 25);
            // 
            // toolStripLabel1
            // 
            toolStripLabel1.Name = "toolStripLabel1";
            toolStripLabel1.Size = new Size(52, 22);
            toolStripLabel1.Text = "Scanner:";
            // 
            // ScannersDropDownBtn
            // 
            ScannersDropDownBtn.Image = Resources.scanner;
            ScannersDropDownBtn.ImageTransparentColor = Color.Magenta;
            ScannersDropDownBtn.Name = "ScannersDropDownBtn";
            ScannersDropDownBtn.Size = new Size(110, 22);
            ScannersDropDownBtn.Text = "(No Scanners)";
            ScannersDropDownBtn.ToolTipText = "Select scanner from drop-down";
            // 
            // ScannerSettingsBtn
            // 
            ScannerSettingsBtn.DropDownItems.AddRange(new ToolStripItem[] {
                CompressionSettingsMenuItem,
                PdfConvSettingsMenuItem});
            ScannerSettingsBtn.Image = Resources.scanner2_settings;
            ScannerSettingsBtn.ImageTransparentColor = Color.Magenta;
            ScannerSettingsBtn.Name = "ScannerSettingsBtn";
            ScannerSettingsBtn.Size = new Size(90, 22);
            ScannerSettingsBtn.Text = "Settings...";
            ScannerSettingsBtn.ToolTipText = "Open the settings for the selected scanner...";
            ScannerSettingsBtn.ButtonClick += ScannerSettingsBtn_ButtonClick;
            // 
            // CompressionSettingsMenuItem
            // 
            CompressionSettingsMenuItem.Image = Resources.zip;
            CompressionSettingsMenuItem.Name = "CompressionSettingsMenuItem";
            CompressionSettingsMenuItem.Size = new Size(212, 22);
            CompressionSettingsMenuItem.Text = "Compression Settings...";
            CompressionSettingsMenuItem.Click += CompressionSettingsMenuItem_Click;
            // 
            // PdfConvSettingsMenuItem
            // 
            PdfConvSettingsMenuItem.Image = Resources.pdf;
            PdfConvSettingsMenuItem.Name = "PdfConvSettingsMenuItem";
            PdfConvSettingsMenuItem.Size = new Size(212, 22);
            PdfConvSettingsMenuItem.Text = "PDF Conversion Settings...";
            PdfConvSettingsMenuItem.Click += PdfConvSettingsMenuItem_Click;
            // 
            // DuplexModeBtn
            // 
            DuplexModeBtn.Image = Resources.document_view_book;
            DuplexModeBtn.ImageTransparentColor = Color.Magenta;
            DuplexModeBtn.Name = "DuplexModeBtn";
            DuplexModeBtn.Size = new Size(90, 22);
            DuplexModeBtn.Text = "Duplex: OFF";
            DuplexModeBtn.Click += DuplexModeBtn_Click;
            // 
            // toolStripSeparator1
            // 
            toolStripSeparator1.Name = "toolStripSeparator1";
            toolStripSeparator1.Size = new Size(6, 25);
            // 
            // toolStripLabel2
            // 
            toolStripLabel2.Font = new Font("Tahoma", 8.25F, FontStyle.Bold);
            toolStripLabel2.Name = "toolStripLabel2";
            toolStripLabel2.Size = new Size(72, 22);
            toolStripLabel2.Text = "Scan Batch:";
            // 
            // StartScanBatchBtn
            // 
            StartScanBatchBtn.Font = new Font("Tahoma", 8.25F, FontStyle.Bold);
            StartScanBatchBtn.Image = Resources.browser_forward;
            StartScanBatchBtn.ImageTransparentColor = Color.Magenta;
            StartScanBatchBtn.Name = "StartScanBatchBtn";
            StartScanBatchBtn.Size = new Size(126, 22);
            StartScanBatchBtn.Text = "Start New Batch";
            StartScanBatchBtn.ToolTipText = "Begin a new scan batch";
            // 
            // PauseScanningBtn
            // 
            PauseScanningBtn.DisplayStyle = ToolStripItemDisplayStyle.Image;
            PauseScanningBtn.Enabled = false;
            PauseScanningBtn.Image = Resources.pause;
            PauseScanningBtn.ImageTransparentColor = Color.Magenta;
            PauseScanningBtn.Name = "PauseScanningBtn";
            PauseScanningBtn.Size = new Size(23, 22);
            PauseScanningBtn.Text = "Pause scanning";
            PauseScanningBtn.Visible = false;
            PauseScanningBtn.Click += PauseScanningBtn_Click;
            // 
            // CancelScanningBtn
            // 
            CancelScanningBtn.DisplayStyle = ToolStripItemDisplayStyle.Image;
            CancelScanningBtn.Enabled = false;
            CancelScanningBtn.Image = Resources.scanner2_cancel;
            CancelScanningBtn.ImageTransparentColor = Color.Magenta;
            CancelScanningBtn.Name = "CancelScanningBtn";
            CancelScanningBtn.Size = new Size(23, 22);
            CancelScanningBtn.Text = "Cancel scanning";
            CancelScanningBtn.Click += CancelScanningBtn_Click;
            // 
            // toolStripDropDownButton1
            // 
            toolStripDropDownButton1.Alignment = ToolStripItemAlignment.Right;
            toolStripDropDownButton1.DisplayStyle = ToolStripItemDisplayStyle.Text;
            toolStripDropDownButton1.DropDownItems.AddRange(new ToolStripItem[] {
                RegistrationMenuItem,
                AppSettingsMenuItem,
                ViewLogsMenuItem,
                toolStripSeparator4,
                InstallUpdateMenuItem,
                CreateInstallPackageMenuItem,
                toolStripSeparator2,
                CloseScannerMenuItem});
            toolStripDropDownButton1.Image = (Image)resources.GetObject("toolStripDropDownButton1.Image");
            toolStripDropDownButton1.ImageTransparentColor = Color.Magenta;
            toolStripDropDownButton1.Name = "toolStripDropDownButton1";
            toolStripDropDownButton1.Size = new Size(99, 22);
            toolStripDropDownButton1.Text = "Administration";
            // 
            // RegistrationMenuItem
            // 
            RegistrationMenuItem.Name = "RegistrationMenuItem";
            RegistrationMenuItem.Size = new Size(198, 22);
            RegistrationMenuItem.Text = "Register Databases...";
            RegistrationMenuItem.Click += RegistrationMenuItem_Click;
            // 
            // AppSettingsMenuItem
            // 
            AppSettingsMenuItem.Name = "AppSettingsMenuItem";
            AppSettingsMenuItem.Size = new Size(198, 22);
            AppSettingsMenuItem.Text = "Application Settings...";
            AppSettingsMenuItem.Click += AppSettingsMenuItem_Click;
            // 
            // ViewLogsMenuItem
            // 
            ViewLogsMenuItem.Name = "ViewLogsMenuItem";
            ViewLogsMenuItem.Size = new Size(198, 22);
            ViewLogsMenuItem.Text = "View Logs...";
            ViewLogsMenuItem.Click += ViewLogsMenuItem_Click;
            // 
            // toolStripSeparator4
            // 
            toolStripSeparator4.Name = "toolStripSeparator4";
            toolStripSeparator4.Size = new Size(195, 6);
            // 
            // InstallUpdateMenuItem
            // 
            InstallUpdateMenuItem.Name = "InstallUpdateMenuItem";
            InstallUpdateMenuItem.Size = new Size(198, 22);
            InstallUpdateMenuItem.Text = "Install Update...";
            InstallUpdateMenuItem.Click += InstallUpdateMenuItem_Click;
            // 
            // toolStripSeparator2
            // 
            toolStripSeparator2.Name = "toolStripSeparator2";
            toolStripSeparator2.Size = new Size(195, 6);
            // 
            // CloseScannerMenuItem
            // 
            CloseScannerMenuItem.Name = "CloseScannerMenuItem";
            CloseScannerMenuItem.Size = new Size(198, 22);
            CloseScannerMenuItem.Text = "Close Scanner";
            CloseScannerMenuItem.Click += CloseScannerMenuItem_Click;
            // 
            // TaskTrayIcon
            // 
            TaskTrayIcon.Text = "GALLENEX Scanning Agent";
            TaskTrayIcon.MouseDoubleClick += TaskTrayIcon_MouseDoubleClick;
            // 
            // statusStrip1
            // 
            statusStrip1.Items.AddRange(new ToolStripItem[] {
                StatusLabel,
                ServiceBtn});
            statusStrip1.Location = new Point(0, 414);
            statusStrip1.Name = "statusStrip1";
            statusStrip1.RenderMode = ToolStripRenderMode.Professional;
            statusStrip1.Size = new Size(966, 24);
            statusStrip1.SizingGrip = false;
            statusStrip1.TabIndex = 2;
            statusStrip1.Text = "statusStrip1";
            // 
            // StatusLabel
            // 
            StatusLabel.BorderSides = ToolStripStatusLabelBorderSides.All;
            StatusLabel.BorderStyle = Border3DStyle.SunkenOuter;
            StatusLabel.Name = "StatusLabel";
            StatusLabel.Size = new Size(805, 19);
            StatusLabel.Spring = true;
            StatusLabel.Text = "Idle";
            StatusLabel.TextAlign = ContentAlignment.MiddleLeft;
            // 
            // ServiceBtn
            // 
            ServiceBtn.DropDownItems.AddRange(new ToolStripItem[] {
                InstallServiceMenuItem,
                StartServiceMenuItem,
                StopServiceMenuItem,
                UninstallSepItem,
                UninstallServiceMenuItem,
                toolStripSeparator3,
                UploadNowMenuItem});
            ServiceBtn.Image = Resources.inv_gear2;
            ServiceBtn.ImageTransparentColor = Color.Magenta;
            ServiceBtn.Name = "ServiceBtn";
            ServiceBtn.Size = new Size(146, 22);
            ServiceBtn.Text = "Service: Not Installed";
            // 
            // InstallServiceMenuItem
            // 
            InstallServiceMenuItem.Name = "InstallServiceMenuItem";
            InstallServiceMenuItem.Size = new Size(160, 22);
            InstallServiceMenuItem.Text = "Install Service";
            InstallServiceMenuItem.Click += InstallServiceMenuItem_Click;
            // 
            // StartServiceMenuItem
            // 
            StartServiceMenuItem.Image = Resources.play;
            StartServiceMenuItem.Name = "StartServiceMenuItem";
            StartServiceMenuItem.Size = new Size(160, 22);
            StartServiceMenuItem.Text = "Start Service";
            StartServiceMenuItem.Click += StartServiceMenuItem_Click;
            // 
            // StopServiceMenuItem
            // 
            StopServiceMenuItem.Image = Resources.stop4;
            StopServiceMenuItem.Name = "StopServiceMenuItem";
            StopServiceMenuItem.Size = new Size(160, 22);
            StopServiceMenuItem.Text = "Stop Service";
            StopServiceMenuItem.Click += StopServiceMenuItem_Click;
            // 
            // UninstallSepItem
            // 
            UninstallSepItem.Name = "UninstallSepItem";
            UninstallSepItem.Size = new Size(157, 6);
            // 
            // UninstallServiceMenuItem
            // 
            UninstallServiceMenuItem.Name = "UninstallServiceMenuItem";
            UninstallServiceMenuItem.Size = new Size(160, 22);
            UninstallServiceMenuItem.Text = "Uninstall Service";
            UninstallServiceMenuItem.Click += InstallServiceMenuItem_Click;
            // 
            // toolStripSeparator3
            // 
            toolStripSeparator3.Name = "toolStripSeparator3";
            toolStripSeparator3.Size = new Size(157, 6);
            // 
            // UploadNowMenuItem
            // 
            UploadNowMenuItem.Image = Resources.playingrun;
            UploadNowMenuItem.Name = "UploadNowMenuItem";
            UploadNowMenuItem.Size = new Size(160, 22);
            UploadNowMenuItem.Text = "Upload Now";
            UploadNowMenuItem.Click += UploadNowMenuItem_Click;
            // 
            // InitTimer
            // 
            InitTimer.Tick += InitTimer_Tick;
            // 
            // groupBox1
            // 
            groupBox1.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
            groupBox1.Controls.Add(PendingBatchesPanel);
            groupBox1.Font = new Font("Tahoma", 9F, FontStyle.Regular, GraphicsUnit.Point, ((byte)(0)));
            groupBox1.Location = new Point(17, 28);
            groupBox1.Name = "groupBox1";
            groupBox1.Size = new Size(933, 383);
            groupBox1.TabIndex = 0;
            groupBox1.TabStop = false;
            groupBox1.Text = "Pending Batches";
            // 
            // PendingBatchesPanel
            // 
            PendingBatchesPanel.ColumnCount = 3;
            PendingBatchesPanel.ColumnStyles.Add(new ColumnStyle());
            PendingBatchesPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100F));
            PendingBatchesPanel.ColumnStyles.Add(new ColumnStyle());
            PendingBatchesPanel.Controls.Add(PendingBatchListView, 0, 0);
            PendingBatchesPanel.Controls.Add(ImportBatchBtn, 2, 1);
            PendingBatchesPanel.Controls.Add(OpenPendingBatchBtn, 0, 1);
            PendingBatchesPanel.Dock = DockStyle.Fill;
            PendingBatchesPanel.Location = new Point(3, 18);
            PendingBatchesPanel.Name = "PendingBatchesPanel";
            PendingBatchesPanel.RowCount = 2;
            PendingBatchesPanel.RowStyles.Add(new RowStyle(SizeType.Percent, 100F));
            PendingBatchesPanel.RowStyles.Add(new RowStyle());
            PendingBatchesPanel.Size = new Size(927, 362);
            PendingBatchesPanel.TabIndex = 0;
            // 
            // PendingBatchListView
            // 
            PendingBatchListView.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
            PendingBatchesPanel.SetColumnSpan(PendingBatchListView, 3);
            PendingBatchListView.Location = new Point(3, 3);
            PendingBatchListView.Name = "PendingBatchListView";
            PendingBatchListView.Size = new Size(921, 326);
            PendingBatchListView.TabIndex = 0;
            PendingBatchListView.SelectedBatchChanged += PendingBatchListView_SelectedBatchChanged;
            PendingBatchListView.BatchEnterKey += PendingBatchListView_BatchDoubleClick;
            PendingBatchListView.BatchDoubleClick += PendingBatchListView_BatchDoubleClick;
            PendingBatchListView.BatchClick += PendingBatchListView_BatchClick;
            // 
            // ImportBatchBtn
            // 
            ImportBatchBtn.AutoSize = true;
            ImportBatchBtn.AutoSizeMode = AutoSizeMode.GrowAndShrink;
            ImportBatchBtn.Location = new Point(767, 335);
            ImportBatchBtn.Name = "ImportBatchBtn";
            ImportBatchBtn.Size = new Size(157, 24);
            ImportBatchBtn.TabIndex = 2;
            ImportBatchBtn.Text = "Import Batch From Disk...";
            ImportBatchBtn.UseVisualStyleBackColor = true;
            ImportBatchBtn.Click += ImportBatchBtn_Click;
            // 
            // OpenPendingBatchBtn
            // 
            OpenPendingBatchBtn.AutoSize = true;
            OpenPendingBatchBtn.AutoSizeMode = AutoSizeMode.GrowAndShrink;
            OpenPendingBatchBtn.Enabled = false;
            OpenPendingBatchBtn.Location = new Point(3, 335);
            OpenPendingBatchBtn.Name = "OpenPendingBatchBtn";
            OpenPendingBatchBtn.Size = new Size(82, 24);
            OpenPendingBatchBtn.TabIndex = 1;
            OpenPendingBatchBtn.Text = "Open Batch";
            OpenPendingBatchBtn.UseVisualStyleBackColor = true;
            OpenPendingBatchBtn.Click += OpenPendingBatchBtn_Click;
            // 
            // PendingBatchMenu
            // 
            PendingBatchMenu.Items.AddRange(new ToolStripItem[] {
                AcceptBatchMenuItem,
                DeleteBatchMenuItem});
            PendingBatchMenu.Name = "PendingBatchMenu";
            PendingBatchMenu.Size = new Size(145, 48);
            // 
            // AcceptBatchMenuItem
            // 
            AcceptBatchMenuItem.Image = Resources.check_valid;
            AcceptBatchMenuItem.Name = "AcceptBatchMenuItem";
            AcceptBatchMenuItem.Size = new Size(144, 22);
            AcceptBatchMenuItem.Text = "Accept Batch";
            AcceptBatchMenuItem.Click += AcceptBatchMenuItem_Click;
            // 
            // DeleteBatchMenuItem
            // 
            DeleteBatchMenuItem.Image = Resources.delete2;
            DeleteBatchMenuItem.Name = "DeleteBatchMenuItem";
            DeleteBatchMenuItem.Size = new Size(144, 22);
            DeleteBatchMenuItem.Text = "Delete Batch";
            DeleteBatchMenuItem.Click += DeleteBatchMenuItem_Click;
            // 
            // InstallPackageSelectionDialog
            // 
            InstallPackageSelectionDialog.DefaultExt = "package";
            InstallPackageSelectionDialog.Filter = "Install Package Files|*.package|All Files|*.*";
            InstallPackageSelectionDialog.Title = "Select Install Package File";
            // 
            // CreateInstallPackageMenuItem
            // 
            CreateInstallPackageMenuItem.Name = "CreateInstallPackageMenuItem";
            CreateInstallPackageMenuItem.Size = new Size(198, 22);
            CreateInstallPackageMenuItem.Text = "Create Install Package...";
            CreateInstallPackageMenuItem.Click += CreateInstallPackageMenuItem_Click;
            // 
            // ZipFileSelectionDialog
            // 
            ZipFileSelectionDialog.DefaultExt = "zip";
            ZipFileSelectionDialog.Filter = "Zip Files|*.zip|All Files|*.*";
            ZipFileSelectionDialog.Title = "Select Zip File for Install Package";
            // 
            // InstallPackageSaveDialog
            // 
            InstallPackageSaveDialog.DefaultExt = "package";
            InstallPackageSaveDialog.Filter = "Install Package Files|*.package|All Files|*.*";
            // 
            // MainForm
            // 
            AutoScaleDimensions = new SizeF(6F, 13F);
            AutoScaleMode = AutoScaleMode.Font;
            ClientSize = new Size(966, 438);
            Controls.Add(groupBox1);
            Controls.Add(statusStrip1);
            Controls.Add(toolStrip1);
            Font = new Font("Tahoma", 8.25F, FontStyle.Regular, GraphicsUnit.Point, ((byte)(0)));
            FormBorderStyle = FormBorderStyle.FixedDialog;
            Icon = (Icon)resources.GetObject("$this.Icon");
            KeyPreview = true;
            MaximizeBox = false;
            Name = "MainForm";
            SizeGripStyle = SizeGripStyle.Hide;
            Text = "GALLENEX Scanning Agent";
            toolStrip1.ResumeLayout(false);
            toolStrip1.PerformLayout();
            DBContextMenu.ResumeLayout(false);
            statusStrip1.ResumeLayout(false);
            statusStrip1.PerformLayout();
            groupBox1.ResumeLayout(false);
            PendingBatchesPanel.ResumeLayout(false);
            PendingBatchesPanel.PerformLayout();
            PendingBatchMenu.ResumeLayout(false);
            ResumeLayout(false);
            PerformLayout();
        }
        #endregion
    }
}
