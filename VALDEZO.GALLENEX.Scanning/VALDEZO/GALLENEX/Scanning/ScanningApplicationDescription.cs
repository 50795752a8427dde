/*
 * Describes the scanning agent to the hosting framework: its service names, the object that wraps
 * the service, and the configuration UI. StartConfigApplication runs MainForm as a single-instance
 * WinForms application, so a second launch passes its startup to the form that is already open
 * instead of opening another. The other overrides name no runtime or initialization type, turn off
 * database sync, and turn off every shutdown or restart reaction to the initialization thread.
 */
using System.Windows.Forms;
using System.ServiceProcess;
using ELBEFEN.Dravimex.Hosting.Service;
using ELBEFEN.Dravimex.Hosting.Service.AppHost;
using ELBEFEN.Dravimex.Config;

using ELBEFEN.Dravimex.Compression;
using ELBEFEN.Dravimex.Compression.Zip;

using ELBEFEN.Dravimex.Core;
using Microsoft.VisualBasic.ApplicationServices;
using VALDEZO.GALLENEX.Scanning.UI;
using VALDEZO.GALLENEX.Scanning.Service;
using System.Management;
using ELBEFEN.Dravimex.Logging;
using ELBEFEN.Dravimex.Coms.Communication;

namespace VALDEZO.GALLENEX.Scanning
{
	/// <summary>
	/// Summary description for ScanningApplicationDescription.
	/// </summary>
	internal class ScanningApplicationDescription : RadixApplicationDescription
	{
        #region - Overrides of RadixApplicationDescription  -

        public override string DefaultServiceName
        {
            get { return "GALLENEXScanningAgent"; }
        }

        public override string ServiceDisplayName
        {
            get { return "GALLENEX Scanning Agent"; }
        }

        protected override IAppService CreateAppServiceInstantiator()
        {
            return new AppServiceWrapper();
        }

        public override void StartConfigApplication()
        {
			// Both calls must come before the first window is created, because
			// SetCompatibleTextRenderingDefault throws once any window exists.
			Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);

            SingleInstanceApplication application = new SingleInstanceApplication(CreateMainForm);
            // An empty argument array is passed, so the process's own command line is not
            // forwarded to the application.
            application.Run(new string[0]);
        }

        private Form CreateMainForm()
        {
            return new MainForm(this);
        }

        private delegate Form CreateMainFormHandler();

        /// <summary>
        /// IsSingleInstance is set in the constructor, before Run, and the form is built through
        /// the callback only when the framework asks for its main form.
        /// </summary>
        private class SingleInstanceApplication : WindowsFormsApplicationBase
        {
            private CreateMainFormHandler _createFormCallback = null;

            public SingleInstanceApplication(CreateMainFormHandler createFormCallback)
            {
                this.IsSingleInstance = true;
                this._createFormCallback = createFormCallback;
            }

            protected override void OnCreateMainForm()
            {
                if (_createFormCallback != null)
                {
                    MainForm = _createFormCallback();
                }
            }

            /// <summary>
            /// Runs in the first instance whenever another launch happens, and the event is passed
            /// on only when the main form is a MainForm.
            /// </summary>
            protected override void OnStartupNextInstance(StartupNextInstanceEventArgs e)
            {
                base.OnStartupNextInstance(e);
                if (MainForm != null && (MainForm is MainForm))
                {
                    ((MainForm)MainForm).OnStartupNextInstance(e);
                }
            }
        }
        #endregion

        #region - Overrides of ApplicationDescription -

        public override string RuntimeTypeName
        {
            get { return null; }
        }

        public override string InitializationTypeName
        {
            get { return null; }
        }

        public override bool DBSyncSupported
        {
            get { return false; }
        }

        public override bool ShutdownOnInitializationThreadExit
        {
            get { return false; }
        }

        public override bool RestartOnInitializationThreadExit
        {
            get { return false; }
        }

        public override bool ShutdownOnInitializationThreadException
        {
            get { return false; }
        }

        public override bool RestartOnInitializationThreadException
        {
            get { return false; }
        }
        #endregion
    }
}
