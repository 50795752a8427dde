using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Threading;

namespace Security.Tests.Jobs
{
    /// <summary>
    /// A folder of the scanning program's own, as it is installed: a temp copy of the program with its
    /// parts and the stand-ins, and its settings file pointing at a stand-in server on a free port of this
    /// machine. The program keeps AppConfig.cfg, Scanners\ and the batches beside its exe (its base
    /// folder) and its settings in static fields, so each job runs in an AppDomain based there.
    /// </summary>
    internal sealed class ProgramDomain : IDisposable
    {
        private const string ConfigText =
            "<?xml version=\"1.0\" encoding=\"utf-8\"?>\n<configuration>\n  <appSettings>\n" +
            "    <add key=\"GALLENEX.Scanning.GALLENEXServer.Url\" value=\"tcp://127.0.0.1:{0}\" />\n" +
            "    <add key=\"(Log Defaults).Log Folder\" value=\"./Logs\" />\n" +
            "    <add key=\"StandInScanner.Folder\" value=\"ScannerPages\" />\n" +
            "  </appSettings>\n</configuration>\n";

        public readonly string Folder;
        public readonly int Port;
        private readonly AppDomain _domain;

        public ProgramDomain()
        {
            Folder = Path.Combine(Path.GetTempPath(), "scanning-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(Folder);
            foreach (string file in Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory))
                if (file.EndsWith(".dll", StringComparison.OrdinalIgnoreCase) || file.EndsWith(".exe", StringComparison.OrdinalIgnoreCase))
                    File.Copy(file, Path.Combine(Folder, Path.GetFileName(file)));

            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            Port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();

            string config = Path.Combine(Folder, "VALDEZO.GALLENEX.Scanning.exe.config");
            File.WriteAllText(config, string.Format(ConfigText, Port));
            var setup = new AppDomainSetup { ApplicationBase = Folder, ConfigurationFile = config };
            _domain = AppDomain.CreateDomain("program-" + Port, null, setup);
            // The program's Main starts the domain, as it does the program, so the program is its entry
            // assembly; this run type does nothing more.
            _domain.ExecuteAssembly(System.IO.Path.Combine(Folder, "VALDEZO.GALLENEX.Scanning.exe"), new[] { "/run:service_install" });
        }

        /// <summary>
        /// Runs steps.step(port) in the program's domain on a UI (STA) thread.
        /// </summary>
        public void Run(Type steps, string step)
        {
            var runner = (StepRunner)_domain.CreateInstanceAndUnwrap(typeof(StepRunner).Assembly.FullName, typeof(StepRunner).FullName);
            string failure = runner.Run(steps.FullName, step, Port, 90000);
            if (failure != null)
                throw new Xunit.Sdk.XunitException(failure);
        }

        public void Dispose()
        {
            try { AppDomain.Unload(_domain); } catch { }
            try { Directory.Delete(Folder, true); } catch { }
        }
    }

    public sealed class StepRunner : MarshalByRefObject
    {
        public string Run(string steps, string step, int port, int timeoutMs)
        {
            string failure = null;
            MethodInfo method = typeof(StepRunner).Assembly.GetType(steps).GetMethod(step, BindingFlags.Static | BindingFlags.Public);
            var thread = new Thread(() =>
            {
                try
                {
                    method.Invoke(null, new object[] { port });
                }
                catch (TargetInvocationException ex)
                {
                    failure = ex.InnerException.ToString();
                }
                catch (Exception ex)
                {
                    failure = ex.ToString();
                }
                // The stand-in server stops with the step, not while the domain unloads (its
                // sockets' last work would then run in a domain that is going away).
                if (Env.Server != null)
                    Env.Server.Dispose();
                failure = Ui.Report(failure);
            });
            thread.IsBackground = true;
            thread.SetApartmentState(ApartmentState.STA);
            thread.Start();
            if (!thread.Join(timeoutMs))
                return step + " did not end in time. " + Ui.Report(null);
            return failure;
        }
    }
}
