/*
 * A user control that wraps a details-mode ListView and shows one row per LoginInfo, with the
 * database name and description as columns and rows grouped by connection URL. Each row is a
 * nested LoginInfoListViewItem that keeps its LoginInfo. Whenever that value is set, the row asks
 * the control's GetGroup for a matching group and rebuilds its text. Callers fill the list through
 * Logins or the Add/Update/Remove methods and read it through Logins, SelectedLoginInfo or
 * GetCheckedLogins. Mouse clicks on the inner list are hit-tested and raised again as events that
 * carry the clicked LoginInfo.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

using VALDEZO.GALLENEX.Scanning.Common;
using VALDEZO.GALLENEX.Scanning.Service;

namespace VALDEZO.GALLENEX.Scanning.UI
{
    public class LoginInfoListView
        : UserControl
    {
        private System.ComponentModel.IContainer components = null;
        private System.Windows.Forms.ListView List;
        private System.Windows.Forms.ColumnHeader DBNameColumn;
        private System.Windows.Forms.ColumnHeader DBDescriptionColumn;

        public event EventHandler SelectedLoginInfoChanged;
        public event LoginInfoMouseEventHandler LoginInfoClick;
        public event LoginInfoEventHandler LoginInfoDoubleClick;

        public LoginInfoListView()
        {
            InitializeComponent();

            SizeColumns();
        }

        [DefaultValue(false)]
        public bool HideSelection
        {
            get { return List.HideSelection; }
            set { List.HideSelection = value; }
        }

        /// <summary>
        /// The description column takes all width left after the name column and a 25-pixel margin.
        /// For example, a 588-pixel list with a 60-pixel name column gives 588 - 25 - 60 = 503.
        /// This runs again on each layout of the inner list, so the column follows resizing.
        /// </summary>
        private void SizeColumns()
        {
            if (List.Columns.Count > 0)
            {
                int totalWidth = List.Width - 25;

                DBDescriptionColumn.Width = totalWidth - DBNameColumn.Width;
            }
        }

        private void List_Layout(object sender, LayoutEventArgs e)
        {
            SizeColumns();
        }

        public void Clear()
        {
            List.Items.Clear();
        }

        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [Browsable(false)]
        public LoginInfo[] Logins
        {
            get
            {
                // Returns the LoginInfo of every row in display order, as a new array; an empty
                // list gives an empty array.
                List<LoginInfo> logins = new List<LoginInfo>(List.Items.Count);
                foreach (LoginInfoListViewItem lvi in List.Items)
                {
                    logins.Add(lvi.LoginInfo);
                }
                return logins.ToArray();
            }
            set
            {
                // BeginUpdate and EndUpdate wrap the rebuild in try/finally, so drawing resumes
                // even if adding a row throws.
                List.BeginUpdate();
                try
                {
                    List.Items.Clear();
                    // Groups are cleared along with items because each new row creates or finds
                    // its own group through GetGroup. A null value leaves the list empty.
                    List.Groups.Clear();

                    if (value != null)
                    {
                        LoginInfoListViewItem lvi;
                        foreach (LoginInfo login in value)
                        {
                            lvi = new LoginInfoListViewItem(this, login);

                            List.Items.Add(lvi);
                        }
                    }
                }
                finally
                {
                    List.EndUpdate();
                }
            }
        }

        public LoginInfoListViewItem AddLoginInfo(LoginInfo loginInfo)
        {
            return AddLoginInfo(loginInfo, false);
        }

        public LoginInfoListViewItem AddLoginInfo(LoginInfo loginInfo, bool select)
        {
            return AddLoginInfo(-1, loginInfo, select);
        }

        /// <summary>
        /// A negative index appends the row; any other index inserts it there. Since MultiSelect is
        /// off, selecting the new row replaces any earlier selection.
        /// </summary>
        public LoginInfoListViewItem AddLoginInfo(int index, LoginInfo loginInfo, bool select)
        {
            LoginInfoListViewItem newItem = new LoginInfoListViewItem(this, loginInfo);

            if (index < 0)
                List.Items.Add(newItem);
            else
                List.Items.Insert(index, newItem);

            if (select)
                newItem.Selected = true;

            return newItem;
        }

        /// <summary>
        /// If a row is found, its LoginInfo is replaced, which regroups the row and rewrites its
        /// text. Otherwise the value is appended as a new row.
        /// </summary>
        public LoginInfoListViewItem UpdateLoginInfo(LoginInfo loginInfo, bool select)
        {
            LoginInfoListViewItem lvi = FindItem(loginInfo);
            if (lvi != null)
            {
                lvi.LoginInfo = loginInfo;

                if (select)
                    lvi.Selected = true;

                return lvi;
            }

            return AddLoginInfo(-1, loginInfo, select);
        }

        /// <summary>
        /// Two passes: the first looks for the very same object, so an identical instance wins over
        /// an earlier row that is only equal; the second compares with ==. Returns null when
        /// neither pass matches.
        /// </summary>
        public LoginInfoListViewItem FindItem(LoginInfo loginInfo)
        {
            foreach (LoginInfoListViewItem lvi in List.Items)
            {
                if (object.ReferenceEquals(lvi.LoginInfo, loginInfo))
                    return lvi;
            }
            foreach (LoginInfoListViewItem lvi in List.Items)
            {
                if (lvi.LoginInfo == loginInfo)
                    return lvi;
            }

            return null;
        }

        public void RemoveLoginInfo(LoginInfo loginInfo)
        {
            LoginInfoListViewItem fitem = FindItem(loginInfo);
            if (null != fitem)
            {
                // Nothing happens when no row matches.
                List.Items.RemoveAt(List.Items.IndexOf(fitem));
            }
        }

        /// <summary>
        /// Groups are keyed by connection URL, compared ordinally and ignoring case. A null
        /// LoginInfo uses an empty-string key with a "(No Connection Info)" header. A group is
        /// created the first time a key is seen and reused after that.
        /// </summary>
        private ListViewGroup GetGroup(LoginInfo loginInfo)
        {
            string connectionAddress = string.Empty;
            if (loginInfo != null)
            {
                connectionAddress = GALLENEXServerConnection.GetConnectionUrl(loginInfo);
            }

            foreach (ListViewGroup lvGroup in List.Groups)
            {
                if (string.Equals(lvGroup.Name, connectionAddress, StringComparison.OrdinalIgnoreCase))
                    return lvGroup;
            }

            ListViewGroup group = null;
            if (loginInfo == null)
                group = new ListViewGroup(connectionAddress, "(No Connection Info)");
            else
                group = new ListViewGroup(connectionAddress, "Connection: " + connectionAddress);

            List.Groups.Add(group);

            return group;
        }

        private void List_SelectedIndexChanged(object sender, EventArgs e)
        {
            OnSelectedLoginInfoChanged(e);
        }

        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [Browsable(false)]
        public LoginInfo SelectedLoginInfo
        {
            get
            {
                // With MultiSelect off there is at most one selected row; null means nothing is
                // selected.
                if (List.SelectedItems != null && List.SelectedItems.Count > 0)
                {
                    return ((LoginInfoListViewItem)List.SelectedItems[0]).LoginInfo;
                }

                return null;
            }
            set
            {
                // The selection is cleared first, so a null value or one that matches no row
                // leaves nothing selected. Otherwise the first row whose LoginInfo is == value
                // gets selected.
                List.SelectedItems.Clear();
                if (value != null)
                {
                    foreach (LoginInfoListViewItem item in List.Items)
                    {
                        if (item.LoginInfo == value)
                        {
                            item.Selected = true;
                            break;
                        }
                    }
                }
            }
        }

        protected virtual void OnSelectedLoginInfoChanged(EventArgs e)
        {
            if (SelectedLoginInfoChanged != null)
                SelectedLoginInfoChanged(this, e);
        }

        private void List_MouseClick(object sender, MouseEventArgs e)
        {
            // Clicks on empty space hit no item and raise no event. The coordinates passed on are
            // relative to the inner list, which fills this control from (0,0).
            ListViewHitTestInfo hitTestInfo = List.HitTest(e.X, e.Y);
            if (hitTestInfo != null && hitTestInfo.Item != null)
            {
                OnLoginInfoClick(new LoginInfoMouseEventArgs(
                    ((LoginInfoListViewItem)hitTestInfo.Item).LoginInfo, e));
            }
        }

        protected virtual void OnLoginInfoClick(LoginInfoMouseEventArgs e)
        {
            if (LoginInfoClick != null)
                LoginInfoClick(this, e);
        }

        private void List_MouseDoubleClick(object sender, MouseEventArgs e)
        {
            ListViewHitTestInfo hitTestInfo = List.HitTest(e.X, e.Y);
            if (hitTestInfo != null && hitTestInfo.Item != null)
            {
                OnLoginInfoDoubleClick(new LoginInfoEventArgs(
                    ((LoginInfoListViewItem)hitTestInfo.Item).LoginInfo));
            }
        }

        protected virtual void OnLoginInfoDoubleClick(LoginInfoEventArgs e)
        {
            if (LoginInfoDoubleClick != null)
                LoginInfoDoubleClick(this, e);
        }

        [DefaultValue(false)]
        [Browsable(true)]
        [Category("Behavior")]
        public bool CheckBoxes
        {
            get { return List.CheckBoxes; }
            set
            {
                // The name column is widened to 80 when checkboxes are shown and set to 60 when
                // they are not; SizeColumns then gives the description column whatever width is
                // left.
                if (value != this.CheckBoxes)
                {
                    List.CheckBoxes = value;
                    if (this.CheckBoxes)
                        DBNameColumn.Width = 80;
                    else
                        DBNameColumn.Width = 60;
                    SizeColumns();
                }
            }
        }

        /// <summary>
        /// Rows are collected in display order; an empty array is returned when none are checked.
        /// </summary>
        public LoginInfo[] GetCheckedLogins()
        {
            List<LoginInfo> logins = new List<LoginInfo>();

            foreach (LoginInfoListViewItem lvi in List.Items)
            {
                if (lvi.Checked)
                {
                    logins.Add(lvi.LoginInfo);
                }
            }

            return logins.ToArray();
        }

        private void List_ItemCheck(object sender, ItemCheckEventArgs e)
        {
            // When a row is locked, the new state is forced back to its IsChecked value, so a
            // user's click has no effect. IsChecked stores its value before setting Checked, so a
            // change made through IsChecked passes through here unchanged even on a locked row.
            LoginInfoListViewItem item = (LoginInfoListViewItem)this.List.Items[e.Index];
            if (!item.AllowCheckedChange)
            {
                e.NewValue = item.IsChecked ?
                    CheckState.Checked : CheckState.Unchecked;
            }
        }

        /// <summary>
        /// These let callers batch several Add/Update/Remove calls into one redraw; each
        /// BeginUpdate needs a matching EndUpdate.
        /// </summary>
        public void BeginUpdate()
        {
            List.BeginUpdate();
        }

        public void EndUpdate()
        {
            List.EndUpdate();
        }

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Component Designer generated code
        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.List = new System.Windows.Forms.ListView();
            this.DBNameColumn = new System.Windows.Forms.ColumnHeader();
            this.DBDescriptionColumn = new System.Windows.Forms.ColumnHeader();
            this.SuspendLayout();
            // 
            // List
            // 
            this.List.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
            this.DBNameColumn,
            this.DBDescriptionColumn});
            this.List.Dock = System.Windows.Forms.DockStyle.Fill;
            this.List.FullRowSelect = true;
            this.List.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable;
            this.List.HideSelection = false;
            this.List.Location = new System.Drawing.Point(0, 0);
            this.List.MultiSelect = false;
            this.List.Name = "List";
            this.List.Size = new System.Drawing.Size(588, 369);
            this.List.TabIndex = 0;
            this.List.UseCompatibleStateImageBehavior = false;
            this.List.View = System.Windows.Forms.View.Details;
            this.List.MouseDoubleClick += new System.Windows.Forms.MouseEventHandler(this.List_MouseDoubleClick);
            this.List.MouseClick += new System.Windows.Forms.MouseEventHandler(this.List_MouseClick);
            this.List.SelectedIndexChanged += new System.EventHandler(this.List_SelectedIndexChanged);
            this.List.ItemCheck += new System.Windows.Forms.ItemCheckEventHandler(this.List_ItemCheck);
            this.List.Layout += new System.Windows.Forms.LayoutEventHandler(this.List_Layout);
            // 
            // DBNameColumn
            // 
            this.DBNameColumn.Text = "Name";
            // 
            // DBDescriptionColumn
            // 
            this.DBDescriptionColumn.Text = "Database Description";
            this.DBDescriptionColumn.Width = 459;
            // 
            // LoginInfoListView
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.List);
            this.Name = "LoginInfoListView";
            this.Size = new System.Drawing.Size(588, 369);
            this.ResumeLayout(false);

        }
        #endregion

        public class LoginInfoEventArgs
            : EventArgs
        {
            public readonly LoginInfo LoginInfo;

            public LoginInfoEventArgs(LoginInfo loginInfo)
            {
                LoginInfo = loginInfo;
            }
        }

        public class LoginInfoMouseEventArgs
            : MouseEventArgs
        {
            public readonly LoginInfo LoginInfo;

            /// <summary>
            /// Copies button, click count, coordinates and wheel delta from the original mouse
            /// event, so subscribers can position things such as a context menu.
            /// </summary>
            public LoginInfoMouseEventArgs(LoginInfo loginInfo, MouseEventArgs e)
                : base(e.Button, e.Clicks, e.X, e.Y, e.Delta)
            {
                LoginInfo = loginInfo;
            }
        }

        public delegate void LoginInfoEventHandler(object sender, LoginInfoEventArgs e);
        public delegate void LoginInfoMouseEventHandler(object sender, LoginInfoMouseEventArgs e);

        public class LoginInfoListViewItem : ListViewItem
        {
            /// <summary>
            /// Kept so the row can reach the control's private GetGroup whenever its LoginInfo
            /// changes.
            /// </summary>
            private LoginInfoListView _parent;
            private LoginInfo _loginInfo;
            private bool _isChecked;
            private bool _allowCheckedChange = true;
            public LoginInfoListViewItem(LoginInfoListView parent, LoginInfo loginInfo)
            {
                _parent = parent;
                LoginInfo = loginInfo;
            }

            public LoginInfo LoginInfo
            {
                get { return _loginInfo; }
                set
                {
                    _loginInfo = value;
                    // The group is assigned before the text is rebuilt. SubItems is cleared so
                    // that setting the value again yields exactly two columns, name and
                    // description, rather than adding more.
                    Group = _parent.GetGroup(_loginInfo);

                    SubItems.Clear();

                    this.Text = this.LoginInfo.Database.Name;
                    SubItems.Add(this.LoginInfo.Database.Description);
                }

            }

            public bool IsChecked
            {
                get { return _isChecked; }
                set
                {
                    // Setting an unchanged value does nothing, so repeated assignments do not
                    // raise ItemCheck again.
                    if (value != this.IsChecked)
                    {
                        _isChecked = value;
                        Checked = value;
                    }
                }
            }

            public bool AllowCheckedChange
            {
                get { return _allowCheckedChange; }
                set
                {
                    if (value != this.AllowCheckedChange)
                    {
                        _allowCheckedChange = value;
                        // A locked row has its text greyed out; Color.Empty returns it to the
                        // list's default colour. Rows start unlocked.
                        if (AllowCheckedChange)
                            ForeColor = System.Drawing.Color.Empty;
                        else ForeColor = System.Drawing.SystemColors.GrayText;
                    }
                }
            }
        }
    }
}
