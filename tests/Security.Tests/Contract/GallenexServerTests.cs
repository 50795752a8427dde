/*
 * Runs a scanning server on a loopback port, backed by an accounts file and a data folder in a
 * temporary directory, connects a compressed agent connection to it, and checks the scanning
 * service calls made through that connection. The constructor writes the accounts file, finds a
 * free port, starts the server and connects; xUnit builds a new instance for every test, and
 * Dispose closes the connection and server and deletes the folder. The tests cover registration by
 * key and by user name, batch uploads with re-send marking, and update package offers.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using GallenexServer;
using VALDEZO.GALLENEX.Scanning.Common;
using VALDEZO.GALLENEX.Scanning.Common.Net;
using Xunit;

namespace Security.Tests.Contract
{
    /// <summary>
    /// The program's connection to the stand-in GALLENEX server on loopback, compressed as the
    /// program's own connection is.
    /// </summary>
    public class GallenexServerTests : IDisposable
    {
        /// <summary>
        /// Agent-side connection that connects in its constructor, so a test gets a live connection
        /// from the fixture.
        /// </summary>
        private class AgentConnection : ScanningGallenexHostConnection
        {
            public AgentConnection(string url) : base("GALLENEX Scan Extensions", Guid.NewGuid(), url)
            {
                // Turned off before Connect is called.
                AutoReconnect = false;
                Connect();
            }

            /// <summary>
            /// Makes the connection compressed by default.
            /// </summary>
            protected override bool DefaultCompressed
            {
                get { return true; }
            }
        }

        /// <summary>
        /// A new GUID per instance gives each test its own folder.
        /// </summary>
        private readonly string _folder = Path.Combine(Path.GetTempPath(), "gallenex-" + Guid.NewGuid().ToString("N"));
        private readonly ScanningServer _server;
        private readonly AgentConnection _connection;

        public GallenexServerTests()
        {
            Directory.CreateDirectory(_folder);
            // Lines define two databases with descriptions, a key tied to Clinic, and a user with
            // password pw allowed Clinic and Billing; the first line is a comment.
            File.WriteAllLines(Path.Combine(_folder, "accounts.txt"), new[]
            {
                "# test accounts",
                "database Clinic Main clinic",
                "database Billing Billing office",
                "key ABCD-EFGH-IJKL Clinic",
                "user admin pw Clinic Billing",
            });
            // Port 0 picks a free port; the listener is stopped at once so the server can bind
            // that same port.
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            int port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();

            // The store gets the accounts file, a Data folder for batches, and the test folder,
            // where update packages are placed.
            _server = new ScanningServer(port, new ServerStore(Path.Combine(_folder, "accounts.txt"), Path.Combine(_folder, "Data"), _folder));
            _server.Start();
            _connection = new AgentConnection("tcp://127.0.0.1:" + port);
        }

        public void Dispose()
        {
            // The connection is closed before the server, and the folder is removed last, after
            // nothing uses its files.
            _connection.Dispose();
            _server.Dispose();
            Directory.Delete(_folder, true);
        }

        [Fact]
        public void RegistersByKeyAndByAdminLoginAndRefusesOthers()
        {
            IScanningService service = _connection.ScanningService;

            // A known key gives a login for the key's database with a login key filled in.
            LoginInfo byKey = service.GetLoginInfoByKey("ABCD-EFGH-IJKL");
            Assert.Equal("Clinic", byKey.Database.Name);
            Assert.False(string.IsNullOrEmpty(byKey.LoginKey));
            // An unknown key fails with a message that mentions the key.
            Assert.Contains("key", Assert.ThrowsAny<Exception>(() => service.GetLoginInfoByKey("ZZZZ-EFGH-IJKL")).Message);

            GALLENEXDatabase[] databases = service.GetDatabases("admin", "pw");
            // Databases come back in the order the accounts file lists them.
            Assert.Equal(new[] { "Clinic", "Billing" }, databases.Select(d => d.Name));
            Assert.Contains("password", Assert.ThrowsAny<Exception>(() => service.GetDatabases("admin", "wrong")).Message);

            // Only the requested database gets a login, and its key differs from the one issued by
            // the registration key.
            LoginInfo[] byUser = service.GetLoginInfoByUser("admin", "pw", new[] { databases[1] });
            Assert.Single(byUser);
            Assert.Equal("Billing", byUser[0].Database.Name);
            Assert.NotEqual(byKey.LoginKey, byUser[0].LoginKey);
            // A database the user is not allowed fails the call.
            Assert.ThrowsAny<Exception>(() => service.GetLoginInfoByUser("admin", "pw", new[] { new GALLENEXDatabase("Secret", null) }));
        }

        [Fact]
        public void UploadsBatchInCallsOfEightMarksItAndSeesStoredImagesOnSecondTry()
        {
            IScanningService service = _connection.ScanningService;
            LoginInfo login = service.GetLoginInfoByKey("ABCD-EFGH-IJKL");

            var batch = new ScanBatch();
            batch.ID.Value = Guid.NewGuid().ToString("N");
            batch.Database = login.Database;
            batch.Status = ScanBatch.Statuses.Accepted;
            string imageFolder = Path.Combine(_folder, "images");
            Directory.CreateDirectory(imageFolder);
            var names = new List<string>();
            // Ten images Scan001 to Scan010, each starting with its own index byte so the stored
            // copy can be matched.
            for (int index = 1; index <= 10; index++)
            {
                names.Add(string.Format("Scan{0:000}.jpg", index));
                File.WriteAllBytes(Path.Combine(imageFolder, names[index - 1]), new byte[] { (byte)index, 0xFF, 0xD8 });
            }

            // No images are stored for a batch before its first upload.
            Assert.Empty(service.GetScanBatchUploads(login, batch));
            // Eight images and then two, so the upload takes two calls.
            foreach (var part in new[] { names.Take(8), names.Skip(8) })
            {
                ScanImage[] images = part.Select(n => new ScanImage(Path.Combine(imageFolder, n), DateTime.Now)).ToArray();
                Assert.True(service.UploadImageFiles(login, batch.ID.Value, images));
            }
            Assert.True(service.MarkScanBatchUploaded(login, batch.ID.Value));

            // After both calls the server lists the IDs of all ten images in order.
            Assert.Equal(names.Select(ScanImage.GetID), service.GetScanBatchUploads(login, batch));
            // Images are stored under Data, the database name, the batch ID and images.
            string stored = Path.Combine(_folder, "Data", "Clinic", batch.ID.Value, "images", "Scan010.jpg");
            Assert.Equal(new byte[] { 10, 0xFF, 0xD8 }, File.ReadAllBytes(stored));

            // A batch marked for re-sending in the data folder is offered until it is marked uploaded again.
            File.WriteAllText(Path.Combine(_folder, "Data", "Clinic", batch.ID.Value, "restore"), string.Empty);
            // The restore file marks the batch for re-sending, so it is listed until it is marked
            // uploaded again.
            Assert.Equal(new[] { batch.ID.Value }, service.GetRestoreToUploadBatches(login));
            Assert.True(service.MarkScanBatchUploaded(login, batch.ID.Value));
            Assert.Empty(service.GetRestoreToUploadBatches(login));

            // A login key the server never issued is refused.
            Assert.ThrowsAny<Exception>(() => service.GetScanBatchUploads(new LoginInfo(null, login.Database, "FORGED"), batch));
        }

        [Fact]
        public void OffersOnlyAPackageNewerThanTheClient()
        {
            File.WriteAllBytes(Path.Combine(_folder, "ScanningAgent-1.2.0.0.package"), new byte[] { 7, 7 });

            Assert.Equal(new byte[] { 7, 7 }, _connection.ScanningService.CheckForInstallUpdate("0.0.0.0"));
            // A client at the same version gets null.
            Assert.Null(_connection.ScanningService.CheckForInstallUpdate("1.2.0.0"));
        }
    }
}
