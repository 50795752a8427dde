// Stand-in for the GALLENEX server (the scanning agent's upload server), as a console program.
// Settings (GallenexServer.exe.config): GallenexServer.Port, GallenexServer.DataFolder. The accounts
// are in accounts.txt beside the exe; install packages (*<version>.package) are served from there too.
using System;
using System.Configuration;
using System.IO;
using System.Threading;

namespace GallenexServer
{
    public static class Program
    {
        public static int Main(string[] args)
        {
            string folder = AppDomain.CurrentDomain.BaseDirectory;
            int port = int.Parse(ConfigurationManager.AppSettings["GallenexServer.Port"] ?? "7200");
            string dataFolder = Path.Combine(folder, ConfigurationManager.AppSettings["GallenexServer.DataFolder"] ?? "Data");

            var store = new ServerStore(Path.Combine(folder, "accounts.txt"), dataFolder, folder);
            var stopped = new ManualResetEvent(false);
            using (var server = new ScanningServer(port, store))
            {
                server.Start();
                Console.CancelKeyPress += (sender, e) => { e.Cancel = true; stopped.Set(); };
                ScanningService.Log("Started", string.Format("on tcp://127.0.0.1:{0}, data in {1}; Ctrl+C stops", port, dataFolder));
                stopped.WaitOne();
                server.Stop();
            }
            ScanningService.Log("Stopped", string.Empty);
            return 0;
        }
    }
}
