using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using System.Text;
using GallenexServer;
using VALDEZO.GALLENEX.Scanning;
using VALDEZO.GALLENEX.Scanning.Common;
using VALDEZO.GALLENEX.Scanning.Objects;
using VALDEZO.GALLENEX.Scanning.Settings;
using VALDEZO.GALLENEX.Scanning.UI;

namespace Security.Tests.Jobs
{
    /// <summary>
    /// What a job finds on this machine, inside the program's domain: the stand-in server with its
    /// accounts, registrations, the stand-in scanner's pages, batches on disk, the main window.
    /// </summary>
    internal static class Env
    {
        public const string Key = "ABCD-EFGH-IJKL";

        public static string Base
        {
            get { return AppDomain.CurrentDomain.BaseDirectory; }
        }

        /// <summary>The server's console: one line a call.</summary>
        public static readonly StringWriter ServerLog = new StringWriter();

        public static ScanningServer Server;

        public static ScanningServer StartServer(int port)
        {
            string folder = Path.Combine(Base, "Server");
            Directory.CreateDirectory(folder);
            File.WriteAllLines(Path.Combine(folder, "accounts.txt"), new[]
            {
                "database Clinic Main clinic",
                "database Billing Billing office",
                "key " + Key + " Clinic",
                "user admin admin Clinic Billing",
            });
            Console.SetOut(TextWriter.Synchronized(ServerLog));
            Server = new ScanningServer(port, new ServerStore(Path.Combine(folder, "accounts.txt"), Path.Combine(folder, "Data"), folder));
            Server.Start();
            return Server;
        }

        public static int ServerCalls(string call, string details = "")
        {
            return ServerLog.ToString().Split('\n').Count(l => l.Contains(" " + call + " ") && l.Contains(details));
        }

        /// <summary>
        /// Registers Clinic with the server's key, as the registration dialog stores it (the default
        /// connection), and saves the settings.
        /// </summary>
        public static LoginInfo Register()
        {
            LoginInfo login = Server.Store.RegisterByKey(Key);
            login.RegistrationUrl = string.Empty;
            return Add(login);
        }

        /// <summary>
        /// A registration made earlier, without a server at hand (scanning and review need none).
        /// </summary>
        public static LoginInfo Registered(string database)
        {
            return Add(new LoginInfo(string.Empty, new GALLENEXDatabase(database, database + " office")));
        }

        private static LoginInfo Add(LoginInfo login)
        {
            AppConfig.Get().UpdateRegisteredDatabases(new[] { login });
            AppConfig.Get().FixSelectedDatabase();
            AppConfig.Save();
            return login;
        }

        public static void Page(string path, int width, int height, Color color, ImageFormat format)
        {
            Directory.CreateDirectory(Path.GetDirectoryName(path));
            using (var bitmap = new Bitmap(width, height))
            {
                using (Graphics g = Graphics.FromImage(bitmap))
                    g.Clear(color);
                bitmap.Save(path, format);
            }
        }

        /// <summary>
        /// A multi-page TIFF (8-bit grey, uncompressed, one strip a page): GDI+ on Mono reads these but
        /// cannot write them.
        /// </summary>
        public static void MultiPageTiff(string path, int width, int height, params byte[] greys)
        {
            Directory.CreateDirectory(Path.GetDirectoryName(path));
            using (var stream = File.Create(path))
            using (var writer = new BinaryWriter(stream))
            {
                writer.Write((ushort)0x4949);
                writer.Write((ushort)42);
                long next = stream.Position;
                writer.Write(0);
                foreach (byte grey in greys)
                {
                    long data = stream.Position;
                    writer.Write(Enumerable.Repeat(grey, width * height).ToArray());
                    if (stream.Position % 2 == 1)
                        writer.Write((byte)0);
                    long ifd = stream.Position;
                    stream.Position = next;
                    writer.Write((int)ifd);
                    stream.Position = ifd;
                    var entries = new[]
                    {
                        new[] { 256, 4, width }, new[] { 257, 4, height }, new[] { 258, 3, 8 }, new[] { 259, 3, 1 },
                        new[] { 262, 3, 1 }, new[] { 273, 4, (int)data }, new[] { 277, 3, 1 }, new[] { 278, 4, height },
                        new[] { 279, 4, width * height },
                    };
                    writer.Write((ushort)entries.Length);
                    foreach (int[] entry in entries)
                    {
                        writer.Write((ushort)entry[0]);
                        writer.Write((ushort)entry[1]);
                        writer.Write(1);
                        if (entry[1] == 3)
                        {
                            writer.Write((ushort)entry[2]);
                            writer.Write((ushort)0);
                        }
                        else
                        {
                            writer.Write(entry[2]);
                        }
                    }
                    next = stream.Position;
                    writer.Write(0);
                }
            }
        }

        /// <summary>
        /// A PDF of the given number of blank pages (Ghostscript repairs the cross-reference table).
        /// </summary>
        public static void Pdf(string path, int pages, int width, int height)
        {
            var text = new StringBuilder("%PDF-1.4\n1 0 obj << /Type /Catalog /Pages 2 0 R >> endobj\n");
            text.Append("2 0 obj << /Type /Pages /Count " + pages + " /Kids [");
            for (int page = 0; page < pages; page++)
                text.Append((3 + page) + " 0 R ");
            text.Append("] >> endobj\n");
            for (int page = 0; page < pages; page++)
                text.Append((3 + page) + " 0 obj << /Type /Page /Parent 2 0 R /MediaBox [0 0 " + width + " " + height + "] >> endobj\n");
            text.Append("trailer << /Root 1 0 R >>\n%%EOF\n");
            File.WriteAllText(path, text.ToString());
        }

        /// <summary>
        /// A batch as a finished scan leaves it: Pending, its pages in its image folder.
        /// </summary>
        public static ScanBatch Batch(GALLENEXDatabase database, ScanBatch.Statuses status, int pages)
        {
            ScanBatch batch = ScanBatches.Create(database, ScanBatchTypes.All[0]);
            for (int page = 0; page < pages; page++)
                Page(ScanBatches.CreateImageFilePath(AppConfig.Get(), batch, string.Format("Scan{0:000}.jpg", page)),
                    40 + page, 20, Color.Gray, ImageFormat.Jpeg);
            batch.Status = status;
            ScanBatches.Save(batch);
            return batch;
        }

        public static ScanBatch.Statuses? StatusOnDisk(ScanBatch batch)
        {
            ScanBatch saved = ScanBatches.LoadBatch(batch.Database, batch.ID.Value);
            return saved == null ? (ScanBatch.Statuses?)null : saved.Status;
        }

        public static string State(MainForm main)
        {
            return Ui.Get<object>(main, "_state").ToString();
        }

        /// <summary>
        /// The main window as the program opens it, once its scanner is ready and its pending list is
        /// loaded.
        /// </summary>
        public static MainForm OpenMainForm()
        {
            var main = new MainForm(new ScanningApplicationDescription());
            main.Show();
            Ui.Pump(() => State(main) == "Idle", "the main window to find the scanner");
            Ui.Pump(() => Ui.Get<BatchListView>(main, "PendingBatchListView").Batches.Length == ScanBatches.LoadBatchList(ScanBatch.Statuses.Pending).Length,
                "the pending list");
            return main;
        }
    }
}
