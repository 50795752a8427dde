// Stand-in for the GALLENEX server's data: the accounts file a person edits, and a data folder that
// holds the batches, their images and the login keys the server has issued.
using System;
using System.Collections.Generic;
using System.IO;
using System.Text.RegularExpressions;
using ELBEFEN.Dravimex.Coms.Serialization;
using VALDEZO.GALLENEX.Scanning.Common;
using ComsBinaryWriter = ELBEFEN.Dravimex.Coms.Serialization.BinarySerialization.BinaryWriter;

namespace GallenexServer
{
    public class ServerStore
    {
        private const string LoginsFileName = "logins.txt";
        private const string BatchFileName = "batch.cfg";
        private const string ImagesFolderName = "images";
        private const string UploadedMarkerName = "uploaded";
        /// <summary>
        /// A person puts a file of this name into a batch folder to have the agent send it again.
        /// </summary>
        private const string RestoreMarkerName = "restore";

        private readonly string _accountsFile;
        private readonly string _dataFolder;
        private readonly string _packageFolder;
        private readonly object _loginsLock = new object();

        public ServerStore(string accountsFile, string dataFolder, string packageFolder)
        {
            _accountsFile = accountsFile;
            _dataFolder = dataFolder;
            _packageFolder = packageFolder;
            Directory.CreateDirectory(dataFolder);
        }

        #region Accounts

        private class Accounts
        {
            public readonly Dictionary<string, GALLENEXDatabase> Databases = new Dictionary<string, GALLENEXDatabase>(StringComparer.OrdinalIgnoreCase);
            public readonly Dictionary<string, string> Keys = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            public readonly Dictionary<string, string[]> Users = new Dictionary<string, string[]>(StringComparer.OrdinalIgnoreCase);
        }

        private Accounts ReadAccounts()
        {
            var accounts = new Accounts();
            foreach (string line in File.ReadAllLines(_accountsFile))
            {
                string[] parts = line.Trim().Split(new[] { ' ', '\t' }, StringSplitOptions.RemoveEmptyEntries);
                if (parts.Length < 2 || parts[0].StartsWith("#"))
                    continue;
                switch (parts[0].ToLowerInvariant())
                {
                    case "database":
                        accounts.Databases[parts[1]] = new GALLENEXDatabase(parts[1], string.Join(" ", parts, 2, parts.Length - 2));
                        break;
                    case "key":
                        if (parts.Length > 2)
                            accounts.Keys[parts[1]] = parts[2];
                        break;
                    case "user":
                        // user name, password, databases...
                        if (parts.Length > 2)
                            accounts.Users[parts[1]] = parts;
                        break;
                }
            }
            return accounts;
        }

        private static GALLENEXDatabase FindDatabase(Accounts accounts, string name)
        {
            GALLENEXDatabase database;
            if (name == null || !accounts.Databases.TryGetValue(name, out database))
                throw new SerializableException(string.Format("The database '{0}' is not on this server.", name));
            return database;
        }

        public LoginInfo RegisterByKey(string registrationKey)
        {
            Accounts accounts = ReadAccounts();
            string databaseName;
            if (registrationKey == null || !accounts.Keys.TryGetValue(registrationKey.Trim(), out databaseName))
                throw new SerializableException("The registration key is not valid.");
            return IssueLogin(FindDatabase(accounts, databaseName));
        }

        public GALLENEXDatabase[] GetDatabases(string userName, string password)
        {
            Accounts accounts = ReadAccounts();
            string[] user;
            if (userName == null || !accounts.Users.TryGetValue(userName, out user) || user[2] != password)
                throw new SerializableException("The user name or password is not valid.");
            var databases = new List<GALLENEXDatabase>();
            for (int index = 3; index < user.Length; index++)
                databases.Add(FindDatabase(accounts, user[index]));
            return databases.ToArray();
        }

        public LoginInfo[] RegisterByUser(string userName, string password, GALLENEXDatabase[] databases)
        {
            var allowed = new List<GALLENEXDatabase>(GetDatabases(userName, password));
            var logins = new List<LoginInfo>();
            foreach (var database in databases ?? new GALLENEXDatabase[0])
            {
                int index = allowed.IndexOf(database);
                if (index < 0)
                    throw new SerializableException(string.Format("The user may not register the database '{0}'.", database));
                logins.Add(IssueLogin(allowed[index]));
            }
            return logins.ToArray();
        }

        /// <summary>
        /// Each registration gets a new login key, which the agent sends with every later call.
        /// </summary>
        private LoginInfo IssueLogin(GALLENEXDatabase database)
        {
            string loginKey = Guid.NewGuid().ToString("N").ToUpperInvariant();
            lock (_loginsLock)
                File.AppendAllText(Path.Combine(_dataFolder, LoginsFileName), loginKey + " " + database.Name + Environment.NewLine);
            return new LoginInfo(null, database, loginKey);
        }

        /// <summary>
        /// Refuses a login whose key this server did not issue for its database.
        /// </summary>
        private void CheckLogin(LoginInfo login)
        {
            if (login != null && login.Database != null && !string.IsNullOrEmpty(login.LoginKey))
            {
                string path = Path.Combine(_dataFolder, LoginsFileName);
                string[] lines;
                lock (_loginsLock)
                    lines = File.Exists(path) ? File.ReadAllLines(path) : new string[0];
                foreach (string line in lines)
                {
                    string[] parts = line.Split(' ');
                    if (parts.Length == 2 && parts[0] == login.LoginKey && string.Equals(parts[1], login.Database.Name, StringComparison.OrdinalIgnoreCase))
                        return;
                }
            }
            throw new SerializableException("The agent is not registered for this database.");
        }

        #endregion

        #region Batches

        private string GetDatabaseFolder(LoginInfo login)
        {
            string name = login.Database.Name;
            foreach (char c in Path.GetInvalidFileNameChars())
                name = name.Replace(c, '_');
            return Path.Combine(_dataFolder, name);
        }

        private string GetBatchFolder(LoginInfo login, string batchId)
        {
            CheckLogin(login);
            Guid id;
            if (batchId == null || !Guid.TryParseExact(batchId, "N", out id))
                throw new SerializableException("The batch ID is not valid.");
            return Path.Combine(GetDatabaseFolder(login), batchId);
        }

        public string[] GetRestoreBatches(LoginInfo login)
        {
            CheckLogin(login);
            var ids = new List<string>();
            var folder = new DirectoryInfo(GetDatabaseFolder(login));
            if (folder.Exists)
                foreach (var batchFolder in folder.GetDirectories())
                    if (File.Exists(Path.Combine(batchFolder.FullName, RestoreMarkerName)))
                        ids.Add(batchFolder.Name);
            return ids.ToArray();
        }

        /// <summary>
        /// Records the batch as the agent sent it and returns the IDs of its images already stored.
        /// </summary>
        public string[] RecordBatch(LoginInfo login, ScanBatch batch)
        {
            string folder = GetBatchFolder(login, batch == null ? null : batch.ID.Value);
            Directory.CreateDirectory(folder);
            using (var stream = File.Create(Path.Combine(folder, BatchFileName)))
                new ComsBinaryWriter(stream).WriteSerializableObject(batch);
            return GetImageIDs(folder);
        }

        private static string[] GetImageIDs(string batchFolder)
        {
            var images = new DirectoryInfo(Path.Combine(batchFolder, ImagesFolderName));
            if (!images.Exists)
                return new string[0];
            var ids = new List<string>();
            foreach (var file in images.GetFiles())
                ids.Add(file.Name);
            ids.Sort(StringComparer.Ordinal);
            return ids.ToArray();
        }

        public bool StoreImages(LoginInfo login, string batchId, ScanImage[] images)
        {
            string folder = Path.Combine(GetBatchFolder(login, batchId), ImagesFolderName);
            if (images == null || images.Length == 0)
                return false;
            Directory.CreateDirectory(folder);
            foreach (var image in images)
            {
                string name = Path.GetFileName(image.ID ?? string.Empty);
                if (name.Length == 0 || name == "." || name == ".." || image.Data == null)
                    return false;
                File.WriteAllBytes(Path.Combine(folder, name), image.Data);
            }
            return true;
        }

        /// <summary>
        /// Marks the batch uploaded; a restore request for it is then done with.
        /// </summary>
        public bool MarkUploaded(LoginInfo login, string batchId)
        {
            string folder = GetBatchFolder(login, batchId);
            if (!Directory.Exists(folder))
                return false;
            File.WriteAllText(Path.Combine(folder, UploadedMarkerName), DateTime.Now.ToString("s"));
            File.Delete(Path.Combine(folder, RestoreMarkerName));
            return true;
        }

        #endregion

        #region Install packages

        private static readonly Regex PackageVersion = new Regex(@"(\d+(\.\d+){1,3})\.package$", RegexOptions.IgnoreCase);

        /// <summary>
        /// The newest "*&lt;version&gt;.package" file in the package folder, if it is newer than
        /// clientVersion; otherwise null.
        /// </summary>
        public string FindNewerPackage(string clientVersion)
        {
            Version current = new Version(clientVersion);
            string found = null;
            foreach (string file in Directory.GetFiles(_packageFolder, "*.package"))
            {
                Match match = PackageVersion.Match(Path.GetFileName(file));
                if (!match.Success)
                    continue;
                Version version = new Version(match.Groups[1].Value);
                if (version > current)
                {
                    current = version;
                    found = file;
                }
            }
            return found;
        }

        #endregion
    }
}
