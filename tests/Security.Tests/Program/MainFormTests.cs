/*
 * Runs the program's exe, with no arguments, in a separate AppDomain whose base folder is a temp
 * copy of every dll and exe in the test folder. First it saves a config with two registered
 * databases. It then starts the program on its own thread and reads the main window's toolbar
 * state through private fields. Finally it closes the window and checks that the program ends and
 * left AppConfig.cfg behind. The static callbacks run inside the program's domain through
 * DoCallBack and hand their result back with SetData and GetData.
 */
using System;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using VALDEZO.GALLENEX.Scanning.Common;
using VALDEZO.GALLENEX.Scanning.Settings;
using VALDEZO.GALLENEX.Scanning.UI;
using Xunit;

namespace Security.Tests.Program
{
    /// <summary>
    /// Starts the program as its exe starts (Main with no arguments) in an application domain whose
    /// folder is a temp copy of the program, so its settings files land there.
    /// </summary>
    public class MainFormTests : IDisposable
    {
        private readonly string _appDir = Path.Combine(Path.GetTempPath(), "gallenex-program-" + Guid.NewGuid().ToString("N"));

        public MainFormTests()
        {
            Directory.CreateDirectory(_appDir);
            string baseDir = AppDomain.CurrentDomain.BaseDirectory;
            foreach (string file in Directory.GetFiles(baseDir, "*.dll").Concat(Directory.GetFiles(baseDir, "*.exe")))
                File.Copy(file, Path.Combine(_appDir, Path.GetFileName(file)));
        }

        public void Dispose()
        {
            try { Directory.Delete(_appDir, true); }
            catch (IOException) { }
        }

        [Fact]
        public void StartOpensMainWindowWithDatabasesBatchTypesAndScanner()
        {
            AppDomain domain = AppDomain.CreateDomain("Program", null, new AppDomainSetup { ApplicationBase = _appDir });
            // The config is saved before the program starts, so the program finds both databases
            // when it loads.
            domain.DoCallBack(RegisterTwoDatabases);

            // ExecuteAssembly blocks until the program's Main returns, so it runs on a separate
            // thread.
            Thread run = new Thread(() => domain.ExecuteAssembly(Path.Combine(_appDir, "VALDEZO.GALLENEX.Scanning.exe"), new string[0]));
            run.Start();
            // Blocks for up to 30 seconds until the window has listed its scanners.
            domain.DoCallBack(ReadMainWindow);
            string[] window = (string[])domain.GetData("window");
            domain.DoCallBack(CloseMainWindow);

            // RegisterTwoDatabases selects the entry at index 1, so the database button must show
            // CLINIC2.
            Assert.Equal(new[]
            {
                "Status: Idle",
                "Scanners: Folder Scanner",
                "Selected scanner: Folder Scanner",
                "Database: CLINIC2, shown",
                "Batch types: Registrations|Encounter Forms|Payments|Other, enabled",
            }, window);
            // The program thread gets 20 seconds to end after the close; only then is the domain
            // unloaded.
            Assert.True(run.Join(20000), "closing the main window ends the program");
            AppDomain.Unload(domain);
            Assert.True(File.Exists(Path.Combine(_appDir, "AppConfig.cfg")));
        }

        private static void RegisterTwoDatabases()
        {
            AppConfig config = AppConfig.Get();
            // Both entries use the same address; only the database name and the last argument
            // differ.
            config.RegisteredDatabases.Add(new LoginInfo("tcp://127.0.0.1:1", new GALLENEXDatabase("CLINIC1", "First clinic"), "K1"));
            config.RegisteredDatabases.Add(new LoginInfo("tcp://127.0.0.1:1", new GALLENEXDatabase("CLINIC2", "Second clinic"), "K2"));
            config.SelectedDatabase = config.RegisteredDatabases[1];
            AppConfig.Save();
        }

        private static T Field<T>(MainForm form, string name)
        {
            // Reads a private instance field by name. If no field has that name, GetField returns
            // null and GetValue throws.
            return (T)typeof(MainForm).GetField(name, BindingFlags.Instance | BindingFlags.NonPublic).GetValue(form);
        }

        /// <summary>Waits in the program's domain until the init timer has listed the scanners.</summary>
        private static void ReadMainWindow()
        {
            DateTime end = DateTime.Now.AddSeconds(30);
            while (DateTime.Now < end)
            {
                // Application.OpenForms lists the program's forms because this callback runs in
                // the program's domain.
                MainForm form = Application.OpenForms.OfType<MainForm>().FirstOrDefault();
                // Invoke needs a created handle, so the test waits for one before calling Invoke.
                if (form != null && form.IsHandleCreated)
                {
                    // Describe runs on the form's UI thread. A null result means the scanners are
                    // not listed yet, so the loop retries every 50 ms.
                    string[] window = (string[])form.Invoke(new Func<string[]>(() => Describe(form)));
                    if (window != null)
                    {
                        AppDomain.CurrentDomain.SetData("window", window);
                        return;
                    }
                }
                Thread.Sleep(50);
            }
            throw new TimeoutException("The main window did not load its scanners.");
        }

        private static string[] Describe(MainForm form)
        {
            ToolStripDropDownButton scanners = Field<ToolStripDropDownButton>(form, "ScannersDropDownBtn");
            // An empty scanner drop-down means loading has not finished yet.
            if (scanners.DropDownItems.Count == 0)
                return null;
            ToolStripDropDownButton database = Field<ToolStripDropDownButton>(form, "DBDropDownBtn");
            ToolStripDropDownButton batchTypes = Field<ToolStripDropDownButton>(form, "StartScanBatchBtn");
            return new[]
            {
                "Status: " + Field<ToolStripStatusLabel>(form, "StatusLabel").Text,
                "Scanners: " + string.Join("|", scanners.DropDownItems.Cast<ToolStripItem>().Select(i => i.Text)),
                "Selected scanner: " + scanners.Text,
                "Database: " + database.Text + (database.Visible ? ", shown" : ", hidden"),
                "Batch types: " + string.Join("|", batchTypes.DropDownItems.Cast<ToolStripItem>().Select(i => i.Text))
                    + (batchTypes.Enabled ? ", enabled" : ", disabled"),
            };
        }

        private static void CloseMainWindow()
        {
            MainForm form = Application.OpenForms.OfType<MainForm>().First();
            // Close must run on the form's own thread, so it is marshalled with Invoke.
            form.Invoke(new Action(form.Close));
        }
    }
}
