/*
 * Shows the databases registered in AppConfig and lets the user add or remove registrations. The
 * constructor fills the list from AppConfig. The link opens AddDatabasesForm, and on OK its items
 * are written into AppConfig and saved, then the list is reloaded while a wait indicator is held.
 * A right-click on an entry stores that entry in the context menu's Tag, and the Remove item reads
 * it back after confirmation, updates and saves AppConfig, then drops that row from the list. Each
 * handler routes exceptions to ShowError.
 */
using System;
using System.Windows.Forms;

using VALDEZO.GALLENEX.Scanning.Common;
using VALDEZO.GALLENEX.Scanning.Settings;

namespace VALDEZO.GALLENEX.Scanning.UI
{
    public class DatabaseRegistrationForm
        : System.Windows.Forms.Form
    {
        private System.ComponentModel.Container components = null;
        /// <summary>
        /// Created by the first BeginWait call and then reused for the life of the form, so every
        /// wait on this form goes through one counter.
        /// </summary>
        private WaitCounter _waitCounter;
        private System.Windows.Forms.Label label1;
        private LoginInfoListView LoginInfoList;
        private LinkLabel RegisterDBLink;
        private System.Windows.Forms.TableLayoutPanel tableLayoutPanel1;
        private System.Windows.Forms.PictureBox pictureBox1;
        private System.Windows.Forms.Label label2;
        private ContextMenuStrip LoginInfoMenu;
        private ToolStripMenuItem RemoveLoginMenuItem;

        public DatabaseRegistrationForm()
        {
            InitializeComponent();
            // The list is filled once here; afterwards it is either reloaded as a whole after an
            // add or trimmed one row at a time after a removal.
            LoadLoginInfoList();
        }

        private void RegisterDBLink_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
        {
            try
            {
                using (AddDatabasesForm dlg = new AddDatabasesForm())
                {
                    if (DialogResult.OK == dlg.ShowDialog(this))
                    {
                        using (this.BeginWait())
                        {
                            // The steps run in a fixed order: registrations are replaced, the
                            // selected database is fixed against the new set, the config is saved,
                            // and only then is the list refilled from AppConfig so it shows what
                            // was stored. If the dialog returns anything but OK, the config is
                            // left untouched.
                            AppConfig.Get().UpdateRegisteredDatabases(dlg.LoginInfoItems);
                            AppConfig.Get().FixSelectedDatabase();
                            AppConfig.Save();
                            LoadLoginInfoList();
                        }
                    }
                }
            }
            catch (System.Exception ex)
            {
                ShowError(ex);
            }
        }

        private void LoadLoginInfoList()
        {
            LoginInfoList.Logins = AppConfig.Get().RegisteredDatabases.ToArray();
        }

        private void LoginInfoList_LoginInfoClick(object sender, LoginInfoListView.LoginInfoMouseEventArgs e)
        {
            try
            {
                if (e.Button == System.Windows.Forms.MouseButtons.Right)
                {
                    // The clicked entry is parked in the menu's Tag because the menu item's Click
                    // handler gets no list information; RemoveLoginMenuItem_Click casts it back.
                    // The list control fills its area from (0,0), so these coordinates also fit
                    // LoginInfoList.
                    LoginInfoMenu.Tag = e.LoginInfo;
                    LoginInfoMenu.Show(LoginInfoList, e.X, e.Y);
                }
            }
            catch (System.Exception ex)
            {
                ShowError(ex);
            }
        }

        private void RemoveLoginMenuItem_Click(object sender, EventArgs e)
        {
            try
            {
                // Button2 makes Cancel the default, so pressing Enter on the prompt does not
                // remove anything.
                if (DialogResult.OK == MessageBox.Show(this,
                    "Are you sure you want to remove this database registration?", "Remove?",
                    MessageBoxButtons.OKCancel, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2))
                {
                    LoginInfo item = (LoginInfo)LoginInfoMenu.Tag;
                    AppConfig.Get().RemoveRegisteredDatabase(item);
                    AppConfig.Get().FixSelectedDatabase();
                    AppConfig.Save();
                    // Only the one row is removed rather than reloading, so the remaining rows and
                    // groups stay as they are.
                    LoginInfoList.RemoveLoginInfo(item);
                }
            }
            catch (System.Exception ex)
            {
                ShowError(ex);
            }
        }

        protected override void OnKeyDown(KeyEventArgs e)
        {
            try
            {
                // KeyPreview is set in InitializeComponent, so the form gets Escape even while the
                // list has focus.
                if (e.KeyData == Keys.Escape)
                {
                    e.Handled = true;
                    this.Close();
                }
                base.OnKeyDown(e);
            }
            catch (System.Exception ex)
            {
                ShowError(ex);
            }
        }

        /// <summary>
        /// Any failure while showing the message is swallowed, so a handler's catch block cannot
        /// itself throw.
        /// </summary>
        private void ShowError(Exception ex)
        {
            try
            {
                System.Windows.Forms.MessageBox
                        .Show(this, ex.Message, "Error",
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Error);
            }
            catch { }
        }

        protected IDisposable BeginWait()
        {
            if (_waitCounter == null)
                _waitCounter = new WaitCounter(this);
            return _waitCounter.BeginWait();
        }

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            // components is the container the context menu was created with, so disposing it also
            // releases the menu.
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
        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.label1 = new System.Windows.Forms.Label();
            this.RegisterDBLink = new System.Windows.Forms.LinkLabel();
            this.tableLayoutPanel1 = new System.Windows.Forms.TableLayoutPanel();
            this.pictureBox1 = new System.Windows.Forms.PictureBox();
            this.label2 = new System.Windows.Forms.Label();
            this.LoginInfoMenu = new System.Windows.Forms.ContextMenuStrip(this.components);
            this.RemoveLoginMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.LoginInfoList = new VALDEZO.GALLENEX.Scanning.UI.LoginInfoListView();
            this.tableLayoutPanel1.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).BeginInit();
            this.LoginInfoMenu.SuspendLayout();
            this.SuspendLayout();
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Location = new System.Drawing.Point(12, 9);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(165, 13);
            this.label1.TabIndex = 0;
            this.label1.Text = "Currently Registered Databases:";
            // 
            // RegisterDBLink
            // 
            this.RegisterDBLink.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.RegisterDBLink.AutoSize = true;
            this.RegisterDBLink.Location = new System.Drawing.Point(304, 9);
            this.RegisterDBLink.Name = "RegisterDBLink";
            this.RegisterDBLink.Size = new System.Drawing.Size(202, 13);
            this.RegisterDBLink.TabIndex = 2;
            this.RegisterDBLink.TabStop = true;
            this.RegisterDBLink.Text = "Click here to register a new database....";
            this.RegisterDBLink.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.RegisterDBLink_LinkClicked);
            // 
            // tableLayoutPanel1
            // 
            this.tableLayoutPanel1.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.tableLayoutPanel1.AutoSize = true;
            this.tableLayoutPanel1.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.tableLayoutPanel1.BackColor = System.Drawing.SystemColors.Info;
            this.tableLayoutPanel1.ColumnCount = 2;
            this.tableLayoutPanel1.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.tableLayoutPanel1.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tableLayoutPanel1.Controls.Add(this.pictureBox1, 0, 0);
            this.tableLayoutPanel1.Controls.Add(this.label2, 1, 0);
            this.tableLayoutPanel1.ForeColor = System.Drawing.SystemColors.InfoText;
            this.tableLayoutPanel1.Location = new System.Drawing.Point(12, 268);
            this.tableLayoutPanel1.Name = "tableLayoutPanel1";
            this.tableLayoutPanel1.Padding = new System.Windows.Forms.Padding(3);
            this.tableLayoutPanel1.RowCount = 1;
            this.tableLayoutPanel1.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.tableLayoutPanel1.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 32F));
            this.tableLayoutPanel1.Size = new System.Drawing.Size(494, 38);
            this.tableLayoutPanel1.TabIndex = 3;
            // 
            // pictureBox1
            // 
            this.pictureBox1.Image = global::VALDEZO.GALLENEX.Scanning.Properties.Resources.info;
            this.pictureBox1.Location = new System.Drawing.Point(6, 6);
            this.pictureBox1.Name = "pictureBox1";
            this.pictureBox1.Size = new System.Drawing.Size(16, 16);
            this.pictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize;
            this.pictureBox1.TabIndex = 0;
            this.pictureBox1.TabStop = false;
            // 
            // label2
            // 
            this.label2.AutoSize = true;
            this.label2.Location = new System.Drawing.Point(28, 6);
            this.label2.Margin = new System.Windows.Forms.Padding(3);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(246, 26);
            this.label2.TabIndex = 1;
            this.label2.Text = "Right-click to remove a database registration\r\nUse the link at the top to register" +
                " a new database";
            // 
            // LoginInfoMenu
            // 
            this.LoginInfoMenu.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.RemoveLoginMenuItem});
            this.LoginInfoMenu.Name = "LoginInfoMenu";
            this.LoginInfoMenu.Size = new System.Drawing.Size(184, 26);
            // 
            // RemoveLoginMenuItem
            // 
            this.RemoveLoginMenuItem.Image = global::VALDEZO.GALLENEX.Scanning.Properties.Resources.delete2;
            this.RemoveLoginMenuItem.Name = "RemoveLoginMenuItem";
            this.RemoveLoginMenuItem.Size = new System.Drawing.Size(183, 22);
            this.RemoveLoginMenuItem.Text = "Remove Registration";
            this.RemoveLoginMenuItem.Click += new System.EventHandler(this.RemoveLoginMenuItem_Click);
            // 
            // LoginInfoList
            // 
            this.LoginInfoList.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.LoginInfoList.Location = new System.Drawing.Point(12, 25);
            this.LoginInfoList.Name = "LoginInfoList";
            this.LoginInfoList.Size = new System.Drawing.Size(494, 237);
            this.LoginInfoList.TabIndex = 1;
            this.LoginInfoList.LoginInfoClick += new VALDEZO.GALLENEX.Scanning.UI.LoginInfoListView.LoginInfoMouseEventHandler(this.LoginInfoList_LoginInfoClick);
            // 
            // DatabaseRegistrationForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(518, 318);
            this.Controls.Add(this.tableLayoutPanel1);
            this.Controls.Add(this.RegisterDBLink);
            this.Controls.Add(this.LoginInfoList);
            this.Controls.Add(this.label1);
            this.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.KeyPreview = true;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "DatabaseRegistrationForm";
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "Database Registration";
            this.tableLayoutPanel1.ResumeLayout(false);
            this.tableLayoutPanel1.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).EndInit();
            this.LoginInfoMenu.ResumeLayout(false);
            this.ResumeLayout(false);
            this.PerformLayout();

        }
        #endregion
    }
}
