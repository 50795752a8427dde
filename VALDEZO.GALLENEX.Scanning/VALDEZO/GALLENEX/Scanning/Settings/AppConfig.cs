/*
 * Holds the agent's persisted settings: its identity, scanner and image cache choices, transmit
 * schedule, registered databases and image conversion options. Get caches one instance under a
 * lock and falls back to a fresh default when loading fails. Get(false) bypasses the cache, and
 * Save writes the cached instance and drops it so the next Get rereads the file. Loading and
 * saving both allow up to four attempts, 250 ms apart. OnSerialize and OnDeserialize must keep the
 * same field order, and OnDeserialize branches on the stored version so it can read older files.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Security.Cryptography;
using System.Threading;
using System.Windows.Forms;
using ELBEFEN.Dravimex.Coms.ObjectModel;
using ELBEFEN.Dravimex.Coms.Serialization;
using VALDEZO.GALLENEX.Scanning.Common;
using VALDEZO.GALLENEX.Scanning.Logging;
using VALDEZO.GALLENEX.Scanning.Pdf;
namespace VALDEZO.GALLENEX.Scanning.Settings
{
    public class AppConfig : VersionSerializableObject
    {
        #region Constants

        /// <summary>
        /// Name of the settings object passed to Core for both reading and writing.
        /// </summary>
        private const string FileObjectName = "AppConfig";
        /// <summary>
        /// A relative default; ImageCachePath resolves any path that starts with "." against
        /// Config.BasePath.
        /// </summary>
        private const string DefaultImageCachePath = ".\\Batches";
        /// <summary>
        /// Applies to new instances and to files older than version 2, which store no compression
        /// level.
        /// </summary>
        private const int DefaultJpegCompressionLevel = 35;

        #endregion

        #region Static Members

        /// <summary>
        /// The instance returned by Get; it is null until the first Get and again after each Save.
        /// </summary>
        private static AppConfig _appConfig;

        #endregion

        #region Fields

        /// <summary>
        /// Passed as the agent instance ID of every server connection the service opens;
        /// ValidateInstanceInfo replaces it when the stored machine details no longer match.
        /// </summary>
        public Guid InstanceID;
        /// <summary>
        /// Stored together with MachineName so that ValidateInstanceInfo can tell whether the file
        /// now sits on a different machine.
        /// </summary>
        public string OsSerialNumber;
        public string MachineName;

        public string SelectedDeviceName;
        /// <summary>
        /// The stored value, which may be null or relative; ImageCachePath applies the default and
        /// resolves the path.
        /// </summary>
        private string _imageCachePath;
        /// <summary>
        /// May be null, in which case the service falls back to its own default daily schedule.
        /// </summary>
        public TransmitSchedule TransmitSchedule;
        
        public List<LoginInfo> RegisteredDatabases;
        /// <summary>
        /// Expected to be one of RegisteredDatabases; FixSelectedDatabase restores that.
        /// </summary>
        public LoginInfo SelectedDatabase;
        public bool ConvertScannedImagesToJpeg;
        public bool ConvertImportedImagesToJpeg;
        public int JpegCompressionLevel = DefaultJpegCompressionLevel;
        private PdfConversionSettings _pdfConversionSettings;

        #endregion

        #region "Static Members"

        /// <summary>
        /// Returns the cached instance, loading it under _lock on first use so that concurrent
        /// callers share a single load. If loading throws after its retries or yields null, a new
        /// default instance with a fresh identity is cached instead, and it is not written to disk
        /// until Save.
        /// </summary>
        public static AppConfig Get()
        {
            lock (_lock)
            {
                if (_appConfig == null)
                {
                    try
                    {
                        _appConfig = LoadAppConfig();
                        if (_appConfig == null)
                            _appConfig = new AppConfig();
                    }
                    catch
                    {
                        _appConfig = new AppConfig();
                    }
                }
                return _appConfig;
            }
        }

        /// <summary>
        /// With useCache false, each call loads a separate instance from disk and leaves the cache
        /// alone. That call can throw once every load attempt fails, and changes made to the
        /// instance have to be written with SaveExplicitInstance.
        /// </summary>
        public static AppConfig Get(bool useCache)
        {
            if (useCache)
                return Get();
            else
                return LoadAppConfig();
        }

        /// <summary>
        /// Writes only when an instance is cached. Dropping it afterwards makes the next Get reread
        /// the file, so every caller sees what was saved.
        /// </summary>
        public static void Save()
        {
            lock (_lock)
            {
                if (_appConfig != null)
                {
                    Save(_appConfig, 1);
                    _appConfig = null; // Get a new one each call to Get().
                }
            }
        }

        private static AppConfig LoadAppConfig()
        {
            return LoadAppConfig(1);
        }

        /// <summary>
        /// Attempts 1 to 3 sleep 250 ms and recurse on failure, and a fourth failure rethrows. When
        /// a loaded instance's identity no longer matches this machine, it gets a new identity that
        /// is saved at once.
        /// </summary>
        private static AppConfig LoadAppConfig(int tryCount)
        {
            try
            {
                AppConfig ret = Core.OpenSettingFile<AppConfig>(AppConfig.FileObjectName);
                if (!ret.ValidateInstanceInfo())
                    Save(ret, 1);
                return ret;
            }
            catch
            {
                if (tryCount > 3)
                    throw;
                Thread.Sleep(250);
                return LoadAppConfig(tryCount + 1);
            }
        }

        /// <summary>
        /// Do not use this method outside of the internal API dll.  This method will cause a full
        /// load of the underlying class.
        /// </summary>
        internal static AgentInfo GetAgentInfo()
        {
            // Uses the cached instance, loading it first if needed.
            AppConfig config = AppConfig.Get();

            // Get basic info.
            AgentInfo agentInfo = new AgentInfo();
            agentInfo.AgentInstanceID = config.InstanceID;
            agentInfo.MachineName = config.MachineName;
            agentInfo.OsSerialNumber = config.OsSerialNumber;
            return agentInfo;
        }

        /// <summary>
        /// This method will "explicit save" the provided instance.
        /// </summary>
        internal static void SaveExplicitInstance(AppConfig config)
        {
            Save(config, 1);
        }

        /// <summary>
        /// Follows the same retry rule as loading: four attempts 250 ms apart, after which the last
        /// exception propagates.
        /// </summary>
        private static void Save(AppConfig config, int tryCount)
        {
            try
            {
                Core.WriteSettingFile(FileObjectName, config);
            }
            catch
            {
                if (tryCount > 3)
                    throw;
                Thread.Sleep(250);
                Save(config, tryCount + 1);
            }
        }

        internal static TransmitSchedule CreateDefaultTransmitSchedule()
        {
            TransmitSchedule sched = new TransmitSchedule();
            sched.ScheduleType = ScheduleType.Daily;
            // The daily schedule reads only the hour, minute and second of this value.
            sched.DailyTime = new DateTime(1, 1, 1, 2, 0, 0); // Defaulting to 2 AM.
            return sched;
        }

        #endregion

        #region Constructors

        /// <summary>
        /// A new instance gets a fresh identity taken from this machine, an empty database list and
        /// default PDF settings.
        /// </summary>
        public AppConfig()
        {
            InstanceID = Guid.NewGuid();
            OsSerialNumber = SysManagement.GetOSSerialNumber();
            MachineName = Environment.MachineName;

            RegisteredDatabases = new List<LoginInfo>();
            _pdfConversionSettings = new PdfConversionSettings();
        }

        #endregion

        #region Properties

        /// <summary>
        /// An unset or empty value becomes ".\Batches", which resolves to a Batches folder under
        /// Config.BasePath. The directory is created if it is missing on every read, so a read can
        /// throw when the path cannot be created.
        /// </summary>
        public string ImageCachePath
        {
            get
            {
                string ret = _imageCachePath;
                if (string.IsNullOrEmpty(ret))
                    ret = DefaultImageCachePath;
                ret = ResolvePath(ret, true);
                return ret;
            }
            set
            {
                _imageCachePath = value;
            }
        }

        /// <summary>
        /// Only paths that begin with "." are rebased; absolute paths and other relative paths are
        /// returned as given.
        /// </summary>
        private string ResolvePath(string path, bool create)
        {
            // Resolve relative to Config.BasePath.
            if (path.StartsWith("."))
                path = Path.GetFullPath(Path.Combine(Scanning.Config.BasePath, path));

            // Make sure the path exists if create parameter is true.
            if (create)
                if (!Directory.Exists(path))
                    Directory.CreateDirectory(path);

            return path;
        }

        /// <summary>
        /// Exposes the stored value with no default, resolution or directory creation, so it can be
        /// saved back unchanged.
        /// </summary>
        internal string InternalImageCachePath
        {
            get
            {
                return _imageCachePath;
            }
            set
            {
                _imageCachePath = value;
            }
        }

        /// <summary>
        /// Files are written as version 5, and OnDeserialize uses the stored version to decide
        /// which fields a file contains.
        /// </summary>
        protected override int CurrentImplementationVersion
        {
            get
            {
                return 5;
            }
        }

        /// <summary>
        /// The order of the writes defines the file layout and must match the reads in
        /// OnDeserialize. The database count comes before the entries so the reader can size the
        /// list.
        /// </summary>
        protected override void OnSerialize(SerializationWriter writer, object state)
        {
            base.OnSerialize(writer, state);

            writer.WriteByteArrayWithoutLength(this.InstanceID.ToByteArray());
            writer.WriteString(this.OsSerialNumber);
            writer.WriteString(this.MachineName);

            writer.WriteString(SelectedDeviceName);
            writer.WriteString(_imageCachePath);
            writer.WriteSerializableObject(TransmitSchedule);

            writer.WritePositiveInteger(RegisteredDatabases.Count);
            foreach (var item in RegisteredDatabases)
            {
                writer.WriteSerializableObject(item);
            }

            writer.WriteSerializableObject(SelectedDatabase);

            writer.WriteBoolean(ConvertScannedImagesToJpeg);
            writer.WriteBoolean(ConvertImportedImagesToJpeg);
            writer.WriteInteger(JpegCompressionLevel);
            writer.WriteSerializableObject(this._pdfConversionSettings);
        }

        protected override void OnDeserialize(SerializationReader reader, object state)
        {
            base.OnDeserialize(reader, state);

            // Files older than version 5 carry no identity fields, so none are read for them.
            if (this.SerializationVersion >= 5)
            {
                this.InstanceID = new Guid(reader.ReadByteArrayWithLength(16));
                this.OsSerialNumber = reader.ReadString();
                this.MachineName = reader.ReadString();
            }

            SelectedDeviceName = reader.ReadString();
            _imageCachePath = reader.ReadString();
            TransmitSchedule = reader.ReadSerializableObject<TransmitSchedule>();

            int count = reader.ReadPositiveInteger();
            RegisteredDatabases = new List<LoginInfo>(count);
            for (int index = 0; index < count; index++)
            {
                RegisteredDatabases.Add(reader.ReadSerializableObject<LoginInfo>());
            }

            SelectedDatabase = reader.ReadSerializableObject<LoginInfo>();

            // Version 2 stored one flag for both conversions, so the imported-image setting copies
            // the scanned-image one. Version 3 and later store the two flags separately. Earlier
            // files store neither and get the default compression level of 35.
            if (base.SerializationVersion == 2)  
            {
                ConvertScannedImagesToJpeg = reader.ReadBoolean();
                ConvertImportedImagesToJpeg = ConvertScannedImagesToJpeg;
                JpegCompressionLevel = reader.ReadInteger();
            }
            else if (base.SerializationVersion >= 3)
            {
                ConvertScannedImagesToJpeg = reader.ReadBoolean();
                ConvertImportedImagesToJpeg = reader.ReadBoolean();
                JpegCompressionLevel = reader.ReadInteger();
            }
            else
            {
                JpegCompressionLevel = AppConfig.DefaultJpegCompressionLevel;
            }

            // PDF settings are stored from version 4 on, and older files get default settings.
            if (this.SerializationVersion >= 4)
            {
                this._pdfConversionSettings = reader.ReadSerializableObject<PdfConversionSettings>();
            }
            else
            {
                this._pdfConversionSettings = new PdfConversionSettings();
            }
        }

        /// <summary>
        /// Keeps the selection when it equals, by ==, an entry of RegisteredDatabases. Otherwise it
        /// selects the first entry, or null when the list is empty. For example, if the selected
        /// login was removed from a two-entry list, the one remaining entry becomes the selection.
        /// </summary>
        internal void FixSelectedDatabase()
        {
            if (SelectedDatabase != null)
            {
                foreach (var loginInfo in RegisteredDatabases)
                {
                    if (loginInfo == SelectedDatabase)
                        return;
                }
            }

            if (RegisteredDatabases.Count > 0)
                SelectedDatabase = RegisteredDatabases[0];
            else if (SelectedDatabase != null && RegisteredDatabases.Count == 0)
                SelectedDatabase = null;
        }

        protected override bool UseCurrentVersionAfterDeserialize
        {
            get
            {
                return true;
            }
        }

        #endregion "Properties"

        #region Registration Methods

        /// <summary>
        /// Returns each login's Database in list order, including any null Database.
        /// </summary>
        public GALLENEXDatabase[] GetRegisteredDatabases()
        {
            var list = new List<GALLENEXDatabase>(RegisteredDatabases.Count);
            foreach (var login in RegisteredDatabases)
            {
                list.Add(login.Database);
            }
            return list.ToArray();
        }

        /// <summary>
        /// Matches each incoming login to an existing one by Database using ==. A match is replaced
        /// in place, which keeps the list order, and an unmatched login is appended. When the input
        /// holds two logins for the same database, the second replaces the first.
        /// </summary>
        public void UpdateRegisteredDatabases(IEnumerable<LoginInfo> logins)
        {
            foreach (var login in logins)
            {
                bool found = false;
                for (int index = 0; index < RegisteredDatabases.Count; index++)
                {
                    if (login.Database == RegisteredDatabases[index].Database)
                    {
                        RegisteredDatabases[index] = login;
                        found = true;
                        break;
                    }
                }
                if (!found)
                    RegisteredDatabases.Add(login);
            }
        }

        /// <summary>
        /// Removes at most one entry. It looks first for the same login instance and, only if none
        /// matches, for the first entry with the same Database.
        /// </summary>
        public void RemoveRegisteredDatabase(LoginInfo login)
        {
            // Test instance.
            for (int index = 0; index < RegisteredDatabases.Count; index++)
            {
                if (RegisteredDatabases[index] == login)
                {
                    RegisteredDatabases.RemoveAt(index);
                    return;
                }
            }

            // Test actual value.
            for (int index = 0; index < RegisteredDatabases.Count; index++)
            {
                if (RegisteredDatabases[index].Database == login.Database)
                {
                    RegisteredDatabases.RemoveAt(index);
                    return;
                }
            }
        }

        #endregion

        #region Pdf Conversion

        public PdfConversionSettings PdfConversionSettings
        {
            get
            {
                return this._pdfConversionSettings;
            }
            set
            {
                if (value == null)
                {
                    throw new ArgumentNullException();
                }
                // Null is rejected above, so the property keeps a non-null value, and the
                // reference is swapped atomically.
                Interlocked.Exchange<PdfConversionSettings>(ref this._pdfConversionSettings, value);
            }
        }
        public bool IsPdfConversionSupported
        {
            get
            {
                // True only when settings exist and their executable path is reported valid.
                return this.PdfConversionSettings != null && this.PdfConversionSettings.IsPathToGSExecutableValid;
            }
        }
        #endregion

        #region Instance Info
        /// <summary>
        /// Returns true when the stored identity matches this machine. Otherwise it generates a new
        /// InstanceID, refreshes the serial number and the machine name, and returns false so the
        /// loader saves the change. Machine names are compared ignoring case, while the OS serial
        /// number must match exactly.
        /// </summary>
        public bool ValidateInstanceInfo()
        {
            // Some automated builds and machines clone VM's...resulting in duplicate serial numbers.
            if (InstanceID == Guid.Empty || 
                !string.Equals(MachineName, Environment.MachineName, StringComparison.OrdinalIgnoreCase) ||
                OsSerialNumber != SysManagement.GetOSSerialNumber())
            {
                InstanceID = Guid.NewGuid();
                OsSerialNumber = SysManagement.GetOSSerialNumber();
                MachineName = Environment.MachineName;

                return false;
            }

            return true;
        }
        #endregion

        #region private fields

        /// <summary>
        /// Guards _appConfig in Get and Save. Load and write retries run while the lock is held, so
        /// a slow settings file also blocks other Get callers.
        /// </summary>
        private static object _lock = new object();

        #endregion
    }
}
