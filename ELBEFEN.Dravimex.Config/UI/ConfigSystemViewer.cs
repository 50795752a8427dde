/*
 * Shows a set of configuration modules as tabs, one per module, with a single ConfigPropertyGrid
 * that is moved into whichever tab is selected. Assigning Modules rebuilds the tabs: existing
 * pages are reused, pages are added or removed to match the count, and the first module is
 * selected. During the rebuild the _settingModules flag makes the selection handler do nothing, so
 * the grid is repointed only once at the end.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;
using System.Reflection;

namespace ELBEFEN.Dravimex.Config.UI
{
    public class ConfigSystemViewer : UserControl
    {
        #region [ Members ]

        ComponentModel.ConfigModule[] _modules = null;
        /// <summary>
        /// True only inside the Modules setter; it is cleared in a finally block so an exception
        /// cannot leave tab switching disabled.
        /// </summary>
        bool _settingModules;

        private System.ComponentModel.IContainer components = null;
        private TabControl ModuleTabs;
        private ModuleTabPage tabPage1;
        private ConfigPropertyGrid PropGrid;

        #endregion

        #region [ Constructors ]

        public ConfigSystemViewer()
        {
            InitializeComponent();
        }

        #endregion
                             
        #region [ Properties ]

        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public ComponentModel.ConfigModule[] Modules
        {
            get
            {
                return _modules;
            }
            set
            {
                try
                {
                    _settingModules = true;
                    // Parks the grid on this control first so it is not left inside a tab page
                    // that is about to be reused or removed.
                    SetPropertyGridContent(null);

                    _modules = value;

                    if (_modules == null || _modules.Length == 0)
                    {
                        ModuleTabs.TabPages.Clear();
                    }
                    else
                    {
                        int i = 0;

                        foreach (ComponentModel.ConfigModule module in _modules)
                        {
                            ModuleTabPage moduleTab = null;

                            // Pages are reused in order, and the casts hold because only
                            // ModuleTabPage instances, including the designer's tabPage1, are ever
                            // added. With three pages and two modules, pages 0 and 1 are reused
                            // and the loop below removes the third.
                            if (i >= ModuleTabs.TabPages.Count)
                            {
                                moduleTab = new ModuleTabPage();
                                ModuleTabs.TabPages.Add(moduleTab);
                            }
                            else
                                moduleTab = (ModuleTabPage)ModuleTabs.TabPages[i];

                            moduleTab.Module = module;
                            i++;                        
                        }

                        while (ModuleTabs.TabPages.Count > i)
                            ModuleTabs.TabPages.RemoveAt(i);

                        // The grid is set explicitly because the handler is suppressed; this must
                        // come after SelectedIndex, since SetPropertyGridContent parents the grid
                        // to the selected tab.
                        ModuleTabs.SelectedIndex = 0;
                        SetPropertyGridContent(_modules[0]);
                    }
                }
                finally
                {
                    _settingModules = false;
                }
            }
        }
       
        #endregion

        #region [ Methods ]

        private void ModuleTabs_SelectedIndexChanged(object sender, EventArgs e)
        {
            if (_settingModules)
                return;
                                    
            // With no selected tab, as after every page is removed, the grid is hidden.
            if (ModuleTabs.SelectedTab == null)
            {
                SetPropertyGridContent(null);
                return;
            }

            SetPropertyGridContent(((ModuleTabPage)ModuleTabs.SelectedTab).Module);
        }

        private void SetPropertyGridContent(ComponentModel.ConfigModule module)
        {
            // With no module the grid is hidden, emptied and reparented to this control, outside
            // every tab page.
            if (module == null)
            {
                PropGrid.Visible = false;
                PropGrid.ConfigModule = null;
                PropGrid.Parent = this;

                return;
            }

            PropGrid.Parent = ModuleTabs.SelectedTab;
            PropGrid.ConfigModule = module;
            PropGrid.Dock = DockStyle.Fill;
            PropGrid.Visible = true;
        }

        #endregion

        #region [ Component Designer generated code ]

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
                components.Dispose();

            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.ModuleTabs = new TabControl();
            this.tabPage1 = new ModuleTabPage();
            this.PropGrid = new ConfigPropertyGrid();
            this.ModuleTabs.SuspendLayout();
            this.tabPage1.SuspendLayout();
            this.SuspendLayout();
            // 
            // ModuleTabs
            // 
            this.ModuleTabs.Controls.Add(this.tabPage1);
            this.ModuleTabs.Dock = DockStyle.Fill;
            this.ModuleTabs.Location = new Point(0, 0);
            this.ModuleTabs.Name = "ModuleTabs";
            this.ModuleTabs.SelectedIndex = 0;
            this.ModuleTabs.Size = new Size(419, 412);
            this.ModuleTabs.TabIndex = 0;
            this.ModuleTabs.SelectedIndexChanged += new EventHandler(this.ModuleTabs_SelectedIndexChanged);
            // 
            // tabPage1
            // 
            this.tabPage1.Controls.Add(this.PropGrid);
            this.tabPage1.Location = new Point(4, 22);
            this.tabPage1.Module = null;
            this.tabPage1.Name = "tabPage1";
            this.tabPage1.Padding = new Padding(3);
            this.tabPage1.Size = new Size(411, 386);
            this.tabPage1.TabIndex = 0;
            this.tabPage1.Text = "Module Page 1";
            this.tabPage1.UseVisualStyleBackColor = true;
            // 
            // PropGrid
            // 
            this.PropGrid.Dock = DockStyle.Fill;
            this.PropGrid.Location = new Point(3, 3);
            this.PropGrid.Name = "PropGrid";
            this.PropGrid.Size = new Size(405, 380);
            this.PropGrid.TabIndex = 0;
            // 
            // ConfigSystemViewer
            // 
            this.AutoScaleDimensions = new SizeF(6F, 13F);
            this.AutoScaleMode = AutoScaleMode.Font;
            this.Controls.Add(this.ModuleTabs);
            this.Name = "ConfigSystemViewer";
            this.Size = new Size(419, 412);
            this.ModuleTabs.ResumeLayout(false);
            this.tabPage1.ResumeLayout(false);
            this.ResumeLayout(false);
        }

        #endregion

        #region [ Nested Classes ]

        private class ModuleTabPage : TabPage
        {
            private ComponentModel.ConfigModule _module = null;
                  
            /// <summary>
            /// A null module leaves the tab caption unchanged; otherwise the caption becomes the
            /// module's Name.
            /// </summary>
            public ComponentModel.ConfigModule Module
            {
                get { return _module; }
                set
                {
                    _module = value;

                    if (_module != null)
                        Text = _module.Name;
                }
            }


            public ModuleTabPage() : base()
            { }
        }

        #endregion
    }
}
