/*
 * Runs a two-step wizard that registers databases with a GALLENEX server. Step 1 takes a
 * connection URL and either a registration key or an administrator user name and password. The key
 * path finishes at once; the login path first fetches the server's databases for Step 2, where the
 * user checks which to register. Every server call runs on a thread-pool thread from values copied
 * off the controls, and the results come back to the UI thread through BeginInvoke. The Waiting
 * flag is set before each background call and cleared on error or after the list loads; it gates
 * every control and blocks closing until a result arrives.
 */
#region Using Directives

using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Threading;
using System.Windows.Forms;
using ELBEFEN.Dravimex.Logging;
using VALDEZO.GALLENEX.Scanning.Common;
using VALDEZO.GALLENEX.Scanning.Service;
using VALDEZO.GALLENEX.Scanning.Settings;

#endregion

namespace VALDEZO.GALLENEX.Scanning.UI
{
    public class AddDatabasesForm : Form
    {
        #region Fields

        /// <summary>
        /// Stays null until a registration succeeds; it is then set on the UI thread just before
        /// DialogResult becomes OK, so the caller can read it after the dialog returns.
        /// </summary>
        public LoginInfo[] LoginInfoItems;

        /// <summary>
        /// Backing field for Step; assign through the property so the panels and buttons follow.
        /// </summary>
        private Steps _step;
        private bool _waiting;
        /// <summary>
        /// Handle from BeginWait held for as long as Waiting is true and disposed when it clears,
        /// so the wait spans the whole background call.
        /// </summary>
        private IDisposable _waitingObject;
        private IContainer components;
        /// <summary>
        /// Created on the first BeginWait call and then shared by every later call, including the
        /// one held in _waitingObject.
        /// </summary>
        private WaitCounter _waitCounter;

        private SplitContainer StepsContainer;
        private Panel Step1Panel;
        private TextBox PasswordBox;
        private Label label2;
        private TextBox UserNameBox;
        private Label label1;
        private RadioButton AdminUserOption;
        private RadioButton RegKeyOption;
        private MaskedTextBox RegKeyBox;
        private Label label3;
        private Panel Step2Panel;
        private Label label4;
        private Button BackBtn;
        private Button CancelBtn;
        private Button NextBtn;
        private GroupBox groupBox1;
        private Label label5;
        private ComboBox UrlBox;
        private Label label6;
        private LoginInfoListView SelectedLoginsList;
        private PictureBox SecureUrlImage;

        #endregion
        #region Constructors

        /// <summary>
        /// InitializeComponent must run first, because LoadUrlBox, the Step setter and SetUIState
        /// all touch the controls it creates.
        /// </summary>
        public AddDatabasesForm()
        {
            InitializeComponent();
            LoadUrlBox();
            Step = Steps.Step1;
            SetUIState();

            /* 
             * If more than one database has been registered, then
             * the most likely scenario is that the user is an administrator, 
             * so select the admin login controls by default.
             */
            if (AppConfig.Get().RegisteredDatabases.Count > 1)
            {
                // Setting Checked raises the CheckedChanged handlers, which run SetUIState again,
                // so the login boxes become enabled and the key box disabled.
                AdminUserOption.Checked = true;
            }
        }

        #endregion
        #region Properties

        /// <summary>
        /// Setting a step shows only that step's panel, then runs SetStepState so the button
        /// captions and enabled states match the new step.
        /// </summary>
        private Steps Step
        {
            get { return _step; }

            set
            {
                _step = value;

                switch (_step)
                {
                    case Steps.Step1:
                        StepsContainer.Panel1Collapsed = false;
                        StepsContainer.Panel2Collapsed = true;
                        break;
                    case Steps.Step2:
                        // .NET's SplitContainer expands one panel when the other collapses; Mono's
                        // does not, so each case sets both flags.
                        StepsContainer.Panel2Collapsed = false;
                        StepsContainer.Panel1Collapsed = true;
                        break;
                }

                SetStepState();
            }
        }

        /// <summary>
        /// Setting true takes one wait handle, and repeated true assignments reuse it. Setting
        /// false disposes the handle. Either way SetUIState runs, so every input follows the flag.
        /// </summary>
        private bool Waiting
        {
            get { return _waiting; }

            set
            {
                _waiting = value;

                if (_waiting == true)
                {
                    if (_waitingObject == null)
                    {
                        _waitingObject = BeginWait();
                    }
                }
                else if (_waitingObject != null)
                {
                    _waitingObject.Dispose();
                    _waitingObject = null;
                }

                SetUIState();
            }
        }

        #endregion
        #region Events

        /// <summary>
        /// Shared by the key, user name and password boxes, so Next turns on as soon as the
        /// required fields are filled.
        /// </summary>
        private void EntryBox_TextChanged(object sender, EventArgs e)
        {
            try
            {
                using (BeginWait())
                {
                    SetStepState();
                }
            }
            catch (Exception ex)
            {
                ShowError(ex);
            }
        }

        #endregion
        #region Methods

        /// <summary>
        /// Enables each input only when its radio option is selected and no background call is
        /// running, then refreshes the buttons and the URL security icon.
        /// </summary>
        private void SetUIState()
        {
            UrlBox.Enabled = !Waiting;

            RegKeyBox.Enabled = RegKeyOption.Checked && !Waiting;
            UserNameBox.Enabled = AdminUserOption.Checked && !Waiting;
            PasswordBox.Enabled = AdminUserOption.Checked && !Waiting;

            RegKeyOption.Enabled = !Waiting;
            AdminUserOption.Enabled = !Waiting;

            SetStepState();

            SetSecureUrlState();
        }

        /// <summary>
        /// Shows the lock image when IsSecureUrl accepts the current text, and the warning image
        /// otherwise, including when the text does not parse.
        /// </summary>
        private void SetSecureUrlState()
        {
            if (IsSecureUrl())
            {
                SecureUrlImage.Image = Properties.Resources.lock3;
            }
            else
            {
                SecureUrlImage.Image = Properties.Resources.warning2;
            }
        }

        #endregion
        #region Events

        private void RegKeyOption_CheckedChanged(object sender, EventArgs e)
        {
            using (BeginWait())
            {
                SetUIState();
            }
        }

        private void AdminUserOption_CheckedChanged(object sender, EventArgs e)
        {
            using (BeginWait())
            {
                SetUIState();
            }
        }

        #endregion
        #region Methods

        /// <summary>
        /// Both navigation buttons start disabled, and each case turns on only what its step
        /// allows. For example, in Step 1 with the key option, the button reads Finish and is
        /// enabled only at length 14, the length of the mask AAAA-AAAA-AAAA (12 positions plus two
        /// hyphens).
        /// </summary>
        private void SetStepState()
        {
            BackBtn.Enabled = false;
            NextBtn.Enabled = false;
            CancelBtn.Enabled = !Waiting;

            switch (Step)
            {
                case Steps.Step1:

                    if (RegKeyOption.Checked)
                    {
                        NextBtn.Enabled = (RegKeyBox.Text.Length == 14 && !Waiting);
                        NextBtn.Text = "Finish";
                    }
                    else
                    {
                        // The login path only needs both boxes non-empty; the server checks the
                        // credentials when the databases are fetched.
                        NextBtn.Enabled = (UserNameBox.Text.Length > 0 && PasswordBox.Text.Length > 0 && !Waiting);
                        NextBtn.Text = "Next";
                    }

                    break;

                case Steps.Step2:

                    BackBtn.Enabled = !Waiting;
                    NextBtn.Enabled = !Waiting;
                    NextBtn.Text = "Finish";

                    break;
            }
        }

        #endregion
        #region Events

        /// <summary>
        /// Returning to Step 1 keeps the entered values and the loaded list, so pressing Next again
        /// fetches the list anew.
        /// </summary>
        private void BackBtn_Click(object sender, EventArgs e)
        {
            using (BeginWait())
            {
                Step = Steps.Step1;
            }
        }

        private void NextBtn_Click(object sender, EventArgs e)
        {
            try
            {
                using (BeginWait())
                {
                    // Recomputes NextBtn.Enabled before trusting it. In either step this refuses a
                    // second submission while Waiting is set.
                    SetStepState();

                    if (NextBtn.Enabled)
                    {
                        switch (Step)
                        {
                            case Steps.Step1:
                                // If the user cancels the warning about an unencrypted URL,
                                // nothing is queued and the form stays on Step 1.
                                if (VerifyConnectionEncryption())
                                {
                                    if (RegKeyOption.Checked)
                                    {
                                        DoFinish();
                                    }
                                    else
                                    {
                                        LoadDatabases();
                                    }
                                }
                                break;

                            case Steps.Step2:
                                DoFinish();
                                break;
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

        #region Methods

        /// <summary>
        /// An empty box is first resolved to the default connection URL through GetConnectionUrl.
        /// Only the schemes tcps and tcpes count as secure, and any parse or lookup exception
        /// yields false.
        /// </summary>
        [System.Diagnostics.DebuggerNonUserCode]
        private bool IsSecureUrl()
        {
            try
            {
                Uri url = null;

                if (string.IsNullOrEmpty(this.UrlBox.Text))
                {
                    url = new Uri(GALLENEXServerConnection.GetConnectionUrl(this.UrlBox.Text));
                }
                else
                {
                    url = new Uri(this.UrlBox.Text);
                }

                if (url.Scheme.Equals("tcps") == false && url.Scheme.Equals("tcpes") == false)
                {
                    return false;
                }

                return true;
            }
            catch
            {
            }

            return false;
        }

        /// <summary>
        /// Returns true at once for a secure URL. Otherwise it asks the user, with Cancel as the
        /// default button, and returns false only when Cancel is chosen.
        /// </summary>
        private bool VerifyConnectionEncryption()
        {
            if (this.IsSecureUrl() == false)
            {
                string message = string.Format("The connection you are using will not be encrypted. The connection url should be in following form: {{scheme}}://{{host}}:{{port}}. Use the following values for the scheme to enable encryption:\r\n\r\ntcps - Enables full SSL encryption. The server must return a valid certificate that matches the host used in the url.\r\n\r\ntcpes - Enables SSL encryption, but does not verify the identity of the server. This may be used when the server does not have an SSL certificate.\r\n\r\nPress OK to continue using the non-secure connection.\r\nPress Cancel to return to enter a secure url.");

                if (MessageBox.Show(this, message, "Un-Encrypted Url Warning", MessageBoxButtons.OKCancel, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) == DialogResult.Cancel)
                {
                    return false;
                }
            }

            return true;
        }

        /// <summary>
        /// Copies the control values into the work-item state on the UI thread, because the pool
        /// thread must not read WinForms controls. In the login path the checked databases are
        /// collected here for the same reason.
        /// </summary>
        private void DoFinish()
        {
            Waiting = true;

            if (RegKeyOption.Checked)
            {
                ThreadPool.QueueUserWorkItem(RegisterWithKey, new string[] { this.UrlBox.Text, RegKeyBox.Text });
            }
            else
            {
                GALLENEXDatabase[] databases = GetCheckedDatabases();

                ThreadPool.QueueUserWorkItem(RegisterWithAdminUser, new object[] { UserNameBox.Text, PasswordBox.Text, databases, this.UrlBox.Text });
            }
        }

        /// <summary>
        /// Runs on a pool thread. The single LoginInfo returned for the key is wrapped in an array
        /// so both registration paths end in the same RegistrationSuccessful call. Any failure goes
        /// to ReportWaitingError.
        /// </summary>
        private void RegisterWithKey(object state)
        {
            try
            {
                string[] args = (string[])state;
                string url = args[0];
                string registrationKey = args[1];

                using (GALLENEXServerConnection connection = new GALLENEXServerConnection(AppConfig.Get().InstanceID, url))
                {
                    LoginInfo[] loginInfoItems = new LoginInfo[] { connection.ScanningService.GetLoginInfoByKey(registrationKey) };
                    RegistrationSuccessful(loginInfoItems);
                }
            }
            catch (Exception ex)
            {
                ReportWaitingError(ex);
            }
        }

        /// <summary>
        /// Runs on a pool thread with the state built in DoFinish: user name, password, checked
        /// databases and URL, in that order.
        /// </summary>
        private void RegisterWithAdminUser(object state)
        {
            try
            {
                object[] args = state as object[];
                string userName = (string)args[0];
                string password = (string)args[1];
                GALLENEXDatabase[] databases = (GALLENEXDatabase[])args[2];
                string url = (string)args[3];

                using (GALLENEXServerConnection connection = new GALLENEXServerConnection(AppConfig.Get().InstanceID, url))
                {
                    LoginInfo[] loginInfoItems = connection.ScanningService.GetLoginInfoByUser(userName, password, databases);
                    RegistrationSuccessful(loginInfoItems);
                }
            }
            catch (Exception ex)
            {
                ReportWaitingError(ex);
            }
        }

        /// <summary>
        /// Fetching the list needs no selection, so only the credentials and URL are passed to the
        /// pool thread.
        /// </summary>
        private void LoadDatabases()
        {
            Waiting = true;
            ThreadPool.QueueUserWorkItem(LoadDatabases, new string[] { UserNameBox.Text, PasswordBox.Text, this.UrlBox.Text });
        }

        private void LoadDatabases(object state)
        {
            try
            {
                string[] args = state as string[];
                string userName = args[0];
                string password = args[1];
                string url = args[2];

                using (GALLENEXServerConnection connection = new GALLENEXServerConnection(AppConfig.Get().InstanceID, url))
                {
                    // The array argument binds to the LoadDatabases(GALLENEXDatabase[]) overload.
                    // That overload marshals itself to the UI thread, so the connection can be
                    // disposed as soon as this returns.
                    LoadDatabases(connection.ScanningService.GetDatabases(userName, password));
                }
            }
            catch (Exception ex)
            {
                ReportWaitingError(ex);
            }
        }

        /// <summary>
        /// Delegate used to re-enter the array overload on the UI thread.
        /// </summary>
        private delegate void LoadDatabasesHandler(GALLENEXDatabase[] databases);

        /// <summary>
        /// When called from a pool thread, this queues itself onto the UI thread and returns
        /// without waiting. On the UI thread it rebuilds the list, moves to Step 2 and clears
        /// Waiting, and Waiting is cleared even if the rebuild throws.
        /// </summary>
        private void LoadDatabases(GALLENEXDatabase[] databases)
        {
            if (InvokeRequired)
            {
                LoadDatabasesHandler handler = LoadDatabases;
                BeginInvoke(handler, new object[] { databases });
                return;
            }

            try
            {
                SelectedLoginsList.BeginUpdate();
                try
                {
                    SelectedLoginsList.Clear();

                    foreach (GALLENEXDatabase database in databases)
                    {
                        LoginInfoListView.LoginInfoListViewItem item = this.SelectedLoginsList.AddLoginInfo(new LoginInfo(this.UrlBox.Text, database));

                        bool isDbNameMatch;
                        // A database is pre-checked only when it is already registered under the
                        // same connection URL.
                        item.IsChecked = IsRegisteredDatabase(item.LoginInfo.Database, out isDbNameMatch);

                        // A row can be toggled only when it is unchecked and no registered
                        // database has the same Database. A database registered under another URL
                        // therefore stays unchecked and locked.
                        item.AllowCheckedChange = item.Checked == false && isDbNameMatch == false;
                    }
                }
                finally
                {
                    SelectedLoginsList.EndUpdate();
                }
                SelectedLoginsList.Refresh();

                Step = Steps.Step2;
            }
            catch (Exception ex)
            {
                ShowError(ex);
            }

            Waiting = false;
        }

        /// <summary>
        /// The first registered entry whose Database equals the argument decides the result, and
        /// later duplicates are never looked at. Two empty URLs count as a match. Otherwise both
        /// sides are resolved with GetConnectionUrl and compared ignoring case, so the same server
        /// typed in different letter case still matches.
        /// </summary>
        private bool IsRegisteredDatabase(GALLENEXDatabase database, out bool isDbNameMatch)
        {
            isDbNameMatch = false;

            foreach (LoginInfo item in AppConfig.Get().RegisteredDatabases)
            {
                if (item.Database == database)
                {
                    isDbNameMatch = true;

                    if (string.IsNullOrEmpty(item.RegistrationUrl) && string.IsNullOrEmpty(this.UrlBox.Text))
                    {
                        return true;
                    }

                    if (string.Equals(GALLENEXServerConnection.GetConnectionUrl(item), GALLENEXServerConnection.GetConnectionUrl(this.UrlBox.Text), StringComparison.OrdinalIgnoreCase) == true)
                    {
                        return true;
                    }

                    return false;
                }
            }

            return false;
        }

        /// <summary>
        /// Reads the checked rows on the UI thread. If nothing is checked, the array is empty and
        /// is still sent to the server.
        /// </summary>
        private GALLENEXDatabase[] GetCheckedDatabases()
        {
            List<GALLENEXDatabase> databases = new List<GALLENEXDatabase>();

            foreach (LoginInfo item in SelectedLoginsList.GetCheckedLogins())
            {
                databases.Add(item.Database);
            }

            return databases.ToArray();
        }

        private delegate void ShowErrorHandler(Exception ex);

        /// <summary>
        /// Marshals to the UI thread, shows the message, then clears Waiting so the user can
        /// correct the input and retry.
        /// </summary>
        private void ReportWaitingError(Exception ex)
        {
            if (InvokeRequired)
            {
                ShowErrorHandler handler = ReportWaitingError;
                BeginInvoke(handler, new object[] { ex });
                return;
            }
            ShowError(ex);
            Waiting = false;
        }

        private delegate void RegistrationSuccessHandler(LoginInfo[] loginInfoItems);

        /// <summary>
        /// Stamps each result with the URL box text, which cannot change while Waiting keeps it
        /// disabled. Setting DialogResult closes the modal form, and Waiting is left set because
        /// the form is closing.
        /// </summary>
        private void RegistrationSuccessful(LoginInfo[] loginInfoItems)
        {
            if (InvokeRequired)
            {
                RegistrationSuccessHandler handler = RegistrationSuccessful;
                BeginInvoke(handler, new object[] { loginInfoItems });
                return;
            }

            foreach (LoginInfo item in loginInfoItems)
            {
                item.RegistrationUrl = this.UrlBox.Text;
            }
           
            this.LoginInfoItems = loginInfoItems;
            DialogResult = DialogResult.OK;
        }

        /// <summary>
        /// Refuses to close while a background call is pending and no result has arrived. Once
        /// LoginInfoItems is set, the close triggered by DialogResult goes through.
        /// </summary>
        protected override void OnClosing(CancelEventArgs e)
        {
            base.OnClosing(e);

            if (Waiting == true && LoginInfoItems == null)
            {
                e.Cancel = true;
            }
        }

        /// <summary>
        /// Any exception from showing the box, for example when the form is already disposed, is
        /// ignored so the error path itself cannot throw.
        /// </summary>
        private void ShowError(Exception ex)
        {
            try
            {
                MessageBox.Show(this, ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
            catch
            {
            }
        }

        #endregion

        /// <summary>
        /// Adds one entry for each registered database that has a non-empty RegistrationUrl, in
        /// configuration order.
        /// </summary>
        private void LoadUrlBox()
        {
            this.UrlBox.Items.Clear();

            foreach (LoginInfo item in AppConfig.Get().RegisteredDatabases)
            {
                if (string.IsNullOrEmpty(item.RegistrationUrl) == false)
                {
                    this.UrlBox.Items.Add(item.RegistrationUrl);
                }
            }
        }

        /// <summary>
        /// All three URL events refresh the icon, covering list picks, typing and programmatic text
        /// changes.
        /// </summary>
        private void UrlBox_SelectedIndexChanged(object sender, EventArgs e)
        {
            SetSecureUrlState();
        }

        private void UrlBox_TextUpdate(object sender, EventArgs e)
        {
            SetSecureUrlState();
        }

        private void UrlBox_TextChanged(object sender, EventArgs e)
        {
            SetSecureUrlState();
        }

        /// <summary>
        /// Callers wrap short UI updates in using blocks; the long wait over a background call is
        /// held in _waitingObject instead.
        /// </summary>
        protected IDisposable BeginWait()
        {
            if (_waitCounter == null)
            {
                _waitCounter = new WaitCounter(this);
            }

            return _waitCounter.BeginWait();
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }

            base.Dispose(disposing);
        }

        #region Designer

        /// <summary>
        /// Builds the controls and wires their events. RegKeyOption starts checked and Panel2
        /// starts collapsed, matching Step1. CancelBtn closes the form through its DialogResult,
        /// subject to the check in OnClosing.
        /// </summary>
        private void InitializeComponent()
        {
            this.StepsContainer = new SplitContainer();
            this.Step1Panel = new Panel();
            this.UrlBox = new ComboBox();
            this.label6 = new Label();
            this.label5 = new Label();
            this.label3 = new Label();
            this.RegKeyBox = new MaskedTextBox();
            this.PasswordBox = new TextBox();
            this.label2 = new Label();
            this.UserNameBox = new TextBox();
            this.label1 = new Label();
            this.AdminUserOption = new RadioButton();
            this.RegKeyOption = new RadioButton();
            this.Step2Panel = new Panel();
            this.SelectedLoginsList = new LoginInfoListView();
            this.label4 = new Label();
            this.CancelBtn = new Button();
            this.groupBox1 = new GroupBox();
            this.SecureUrlImage = new PictureBox();
            this.NextBtn = new Button();
            this.BackBtn = new Button();
            this.StepsContainer.Panel1.SuspendLayout();
            this.StepsContainer.Panel2.SuspendLayout();
            this.StepsContainer.SuspendLayout();
            this.Step1Panel.SuspendLayout();
            this.Step2Panel.SuspendLayout();
            this.groupBox1.SuspendLayout();
            ((ISupportInitialize)this.SecureUrlImage).BeginInit();
            this.SuspendLayout();
            // 
            // StepsContainer
            // 
            this.StepsContainer.Dock = DockStyle.Fill;
            this.StepsContainer.Location = new Point(3, 17);
            this.StepsContainer.Name = "StepsContainer";
            this.StepsContainer.Panel1.Controls.Add(this.Step1Panel);
            this.StepsContainer.Panel2.Controls.Add(this.Step2Panel);
            this.StepsContainer.Panel2Collapsed = true;
            this.StepsContainer.Size = new Size(398, 263);
            this.StepsContainer.SplitterDistance = 163;
            this.StepsContainer.TabIndex = 0;
            // 
            // Step1Panel
            // 
            this.Step1Panel.Controls.Add(this.SecureUrlImage);
            this.Step1Panel.Controls.Add(this.UrlBox);
            this.Step1Panel.Controls.Add(this.label6);
            this.Step1Panel.Controls.Add(this.label5);
            this.Step1Panel.Controls.Add(this.label3);
            this.Step1Panel.Controls.Add(this.RegKeyBox);
            this.Step1Panel.Controls.Add(this.PasswordBox);
            this.Step1Panel.Controls.Add(this.label2);
            this.Step1Panel.Controls.Add(this.UserNameBox);
            this.Step1Panel.Controls.Add(this.label1);
            this.Step1Panel.Controls.Add(this.AdminUserOption);
            this.Step1Panel.Controls.Add(this.RegKeyOption);
            this.Step1Panel.Dock = DockStyle.Fill;
            this.Step1Panel.Location = new Point(0, 0);
            this.Step1Panel.Name = "Step1Panel";
            this.Step1Panel.Size = new Size(398, 263);
            this.Step1Panel.TabIndex = 0;
            // 
            // UrlBox
            // 
            this.UrlBox.FormattingEnabled = true;
            this.UrlBox.Location = new Point(35, 29);
            this.UrlBox.Name = "UrlBox";
            this.UrlBox.Size = new Size(346, 21);
            this.UrlBox.TabIndex = 0;
            this.UrlBox.SelectedIndexChanged += new EventHandler(this.UrlBox_SelectedIndexChanged);
            this.UrlBox.TextUpdate += new EventHandler(this.UrlBox_TextUpdate);
            this.UrlBox.TextChanged += new EventHandler(this.UrlBox_TextChanged);
            // 
            // label6
            // 
            this.label6.AutoSize = true;
            this.label6.Location = new Point(14, 13);
            this.label6.Name = "label6";
            this.label6.Size = new Size(348, 13);
            this.label6.TabIndex = 9;
            this.label6.Text = "Use this connection url: (leave this blank to use the default connection)";
            // 
            // label5
            // 
            this.label5.AutoSize = true;
            this.label5.Location = new Point(239, 136);
            this.label5.Name = "label5";
            this.label5.Size = new Size(115, 13);
            this.label5.TabIndex = 8;
            this.label5.Text = "(multi-database mode)";
            // 
            // label3
            // 
            this.label3.AutoSize = true;
            this.label3.Location = new Point(52, 98);
            this.label3.Name = "label3";
            this.label3.Size = new Size(90, 13);
            this.label3.TabIndex = 7;
            this.label3.Text = "Registration Key:";
            // 
            // RegKeyBox
            // 
            this.RegKeyBox.Location = new Point(154, 95);
            this.RegKeyBox.Margin = new Padding(3, 10, 3, 3);
            this.RegKeyBox.Mask = "AAAA-AAAA-AAAA";
            this.RegKeyBox.Name = "RegKeyBox";
            this.RegKeyBox.PromptChar = ' ';
            this.RegKeyBox.Size = new Size(100, 21);
            this.RegKeyBox.TabIndex = 2;
            this.RegKeyBox.TextChanged += new EventHandler(this.EntryBox_TextChanged);
            // 
            // PasswordBox
            // 
            this.PasswordBox.Location = new Point(154, 191);
            this.PasswordBox.Name = "PasswordBox";
            this.PasswordBox.PasswordChar = '*';
            this.PasswordBox.Size = new Size(100, 21);
            this.PasswordBox.TabIndex = 5;
            this.PasswordBox.TextChanged += new EventHandler(this.EntryBox_TextChanged);
            // 
            // label2
            // 
            this.label2.AutoSize = true;
            this.label2.Location = new Point(52, 194);
            this.label2.Name = "label2";
            this.label2.Size = new Size(57, 13);
            this.label2.TabIndex = 4;
            this.label2.Text = "Password:";
            // 
            // UserNameBox
            // 
            this.UserNameBox.Location = new Point(154, 159);
            this.UserNameBox.Margin = new Padding(3, 10, 3, 3);
            this.UserNameBox.Name = "UserNameBox";
            this.UserNameBox.Size = new Size(100, 21);
            this.UserNameBox.TabIndex = 4;
            this.UserNameBox.TextChanged += new EventHandler(this.EntryBox_TextChanged);
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Location = new Point(52, 167);
            this.label1.Name = "label1";
            this.label1.Size = new Size(63, 13);
            this.label1.TabIndex = 2;
            this.label1.Text = "User Name:";
            // 
            // AdminUserOption
            // 
            this.AdminUserOption.AutoSize = true;
            this.AdminUserOption.Font = new Font("Tahoma", 8.25F, FontStyle.Bold, GraphicsUnit.Point, 0);
            this.AdminUserOption.Location = new Point(17, 134);
            this.AdminUserOption.Name = "AdminUserOption";
            this.AdminUserOption.Size = new Size(216, 17);
            this.AdminUserOption.TabIndex = 3;
            this.AdminUserOption.Text = "Register with administrative login";
            this.AdminUserOption.UseVisualStyleBackColor = true;
            this.AdminUserOption.CheckedChanged += new EventHandler(this.AdminUserOption_CheckedChanged);
            // 
            // RegKeyOption
            // 
            this.RegKeyOption.AutoSize = true;
            this.RegKeyOption.Checked = true;
            this.RegKeyOption.Font = new Font("Tahoma", 8.25F, FontStyle.Bold, GraphicsUnit.Point, 0);
            this.RegKeyOption.Location = new Point(17, 65);
            this.RegKeyOption.Name = "RegKeyOption";
            this.RegKeyOption.Size = new Size(124, 17);
            this.RegKeyOption.TabIndex = 1;
            this.RegKeyOption.TabStop = true;
            this.RegKeyOption.Text = "Register with key";
            this.RegKeyOption.UseVisualStyleBackColor = true;
            this.RegKeyOption.CheckedChanged += new EventHandler(this.RegKeyOption_CheckedChanged);
            // 
            // Step2Panel
            // 
            this.Step2Panel.Controls.Add(this.SelectedLoginsList);
            this.Step2Panel.Controls.Add(this.label4);
            this.Step2Panel.Dock = DockStyle.Fill;
            this.Step2Panel.Location = new Point(0, 0);
            this.Step2Panel.Name = "Step2Panel";
            this.Step2Panel.Size = new Size(231, 263);
            this.Step2Panel.TabIndex = 0;
            // 
            // SelectedLoginsList
            // 
            this.SelectedLoginsList.CheckBoxes = true;
            this.SelectedLoginsList.Location = new Point(11, 20);
            this.SelectedLoginsList.Name = "SelectedLoginsList";
            this.SelectedLoginsList.Size = new Size(373, 228);
            this.SelectedLoginsList.TabIndex = 2;
            // 
            // label4
            // 
            this.label4.AutoSize = true;
            this.label4.Font = new Font("Tahoma", 8.25F, FontStyle.Bold, GraphicsUnit.Point, 0);
            this.label4.Location = new Point(17, 3);
            this.label4.Name = "label4";
            this.label4.Size = new Size(108, 13);
            this.label4.TabIndex = 1;
            this.label4.Text = "Select Databases:";
            // 
            // CancelBtn
            // 
            this.CancelBtn.Anchor = AnchorStyles.Bottom | AnchorStyles.Left;
            this.CancelBtn.DialogResult = DialogResult.Cancel;
            this.CancelBtn.Location = new Point(12, 302);
            this.CancelBtn.Name = "CancelBtn";
            this.CancelBtn.Size = new Size(75, 25);
            this.CancelBtn.TabIndex = 3;
            this.CancelBtn.Text = "Cancel";
            this.CancelBtn.UseVisualStyleBackColor = true;
            // 
            // groupBox1
            // 
            this.groupBox1.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
            this.groupBox1.Controls.Add(this.StepsContainer);
            this.groupBox1.Location = new Point(10, -1);
            this.groupBox1.Name = "groupBox1";
            this.groupBox1.Size = new Size(404, 283);
            this.groupBox1.TabIndex = 0;
            this.groupBox1.TabStop = false;
            // 
            // SecureUrlImage
            // 
            this.SecureUrlImage.Location = new Point(17, 31);
            this.SecureUrlImage.Name = "SecureUrlImage";
            this.SecureUrlImage.Size = new Size(16, 16);
            this.SecureUrlImage.SizeMode = PictureBoxSizeMode.AutoSize;
            this.SecureUrlImage.TabIndex = 10;
            this.SecureUrlImage.TabStop = false;
            // 
            // NextBtn
            // 
            this.NextBtn.Anchor = AnchorStyles.Bottom | AnchorStyles.Right;
            this.NextBtn.Image = Properties.Resources.arrow_next;
            this.NextBtn.ImageAlign = ContentAlignment.BottomLeft;
            this.NextBtn.Location = new Point(337, 302);
            this.NextBtn.Name = "NextBtn";
            this.NextBtn.Size = new Size(75, 25);
            this.NextBtn.TabIndex = 1;
            this.NextBtn.Text = "Next";
            this.NextBtn.TextAlign = ContentAlignment.MiddleRight;
            this.NextBtn.TextImageRelation = TextImageRelation.TextBeforeImage;
            this.NextBtn.UseVisualStyleBackColor = true;
            this.NextBtn.Click += new EventHandler(this.NextBtn_Click);
            // 
            // BackBtn
            // 
            this.BackBtn.Anchor = AnchorStyles.Bottom | AnchorStyles.Right;
            this.BackBtn.Image = Properties.Resources.arrow_back;
            this.BackBtn.ImageAlign = ContentAlignment.BottomCenter;
            this.BackBtn.Location = new Point(256, 302);
            this.BackBtn.Name = "BackBtn";
            this.BackBtn.Size = new Size(75, 25);
            this.BackBtn.TabIndex = 2;
            this.BackBtn.Text = "Back";
            this.BackBtn.TextAlign = ContentAlignment.MiddleRight;
            this.BackBtn.TextImageRelation = TextImageRelation.ImageBeforeText;
            this.BackBtn.UseVisualStyleBackColor = true;
            this.BackBtn.Click += new EventHandler(this.BackBtn_Click);
            // 
            // AddDatabasesForm
            // 
            this.AutoScaleDimensions = new SizeF(6F, 13F);
            this.AutoScaleMode = AutoScaleMode.Font;
            this.CancelButton = this.CancelBtn;
            this.ClientSize = new Size(424, 339);
            this.Controls.Add(this.groupBox1);
            this.Controls.Add(this.NextBtn);
            this.Controls.Add(this.CancelBtn);
            this.Controls.Add(this.BackBtn);
            this.Font = new Font("Tahoma", 8.25F, FontStyle.Regular, GraphicsUnit.Point, 0);
            this.FormBorderStyle = FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "AddDatabasesForm";
            this.ShowInTaskbar = false;
            this.StartPosition = FormStartPosition.CenterParent;
            this.Text = "Add Databases";
            this.StepsContainer.Panel1.ResumeLayout(false);
            this.StepsContainer.Panel2.ResumeLayout(false);
            this.StepsContainer.ResumeLayout(false);
            this.Step1Panel.ResumeLayout(false);
            this.Step1Panel.PerformLayout();
            this.Step2Panel.ResumeLayout(false);
            this.Step2Panel.PerformLayout();
            this.groupBox1.ResumeLayout(false);
            ((ISupportInitialize)this.SecureUrlImage).EndInit();
            this.ResumeLayout(false);
        }

        #endregion

        /// <summary>
        /// Values are compared only in the switch statements in this class.
        /// </summary>
        private enum Steps
        {
            Step1 = 1,
            Step2 = 2
        }
    }
}
