/*
 * Runs the background service loop. Start arms a one-shot timer whose callback reloads the
 * settings on each tick, decides from the transmit schedule whether to upload, purges old batch
 * files at most hourly and asks the server for an install update. Transmit and CheckForUpdates
 * walk the registered databases and share one connection through InitConnection and
 * ClearConnection. A later login reuses the connection while it targets the same URL, and any
 * failure drops it so the next step reconnects. The callback re-arms the timer only after its own
 * work has finished, and Stop clears the timer reference so the next callback does nothing.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Threading;
using ELBEFEN.Dravimex.Coms.ObjectModel;
using ELBEFEN.Dravimex.Coms.Serialization;
using ELBEFEN.Dravimex.Coms.Serialization.BinarySerialization;
using ELBEFEN.Dravimex.Hosting.Service.Install;
using ELBEFEN.Dravimex.Logging;
using ELBEFEN.Dravimex.Win32;
using VALDEZO.GALLENEX.Scanning.Common;
using VALDEZO.GALLENEX.Scanning.Common.Net;
using VALDEZO.GALLENEX.Scanning.Logging;
using VALDEZO.GALLENEX.Scanning.Objects;
using VALDEZO.GALLENEX.Scanning.Settings;

namespace VALDEZO.GALLENEX.Scanning.Service
{
    public static class Server
    {
        #region Constants

        /// <summary>
        /// Delay in seconds from the end of one tick to the start of the next, because the timer is
        /// re-armed as a one-shot after each run.
        /// </summary>
        const int RunIntervalSeconds = 30;
        /// <summary>
        /// Number of new images gathered before each UploadImageFiles call; for example, a batch
        /// with 19 new images is sent as 8, then 8, then the remaining 3.
        /// </summary>
        const int ImageTransmitCount = 8;
        /// <summary>
        /// Minimum age in days, measured from the file's creation time, before CleanupFiles deletes
        /// the file of an uploaded batch.
        /// </summary>
        const int PurgeScanBatchThresholdDays = 7;

        #endregion

        #region Fields

        /// <summary>
        /// Category under which each failure caught in this class is written to ScanLog.
        /// </summary>
        static readonly Category LogCategory = Category.Create("Service"); 

        /// <summary>
        /// Used whenever the loaded settings carry no schedule; AppConfig builds it as a daily run.
        /// </summary>
        static readonly TransmitSchedule _defaultSchedule;

        /// <summary>
        /// Gates Start and Stop: the timer is created or dropped only when ToggleValue returns
        /// true, and RunCallback reads Value before doing any work.
        /// </summary>
        static TSBool _isRunning;
        static Timer _runTimer;
        /// <summary>
        /// MinValue means no transmit time has been recorded yet; the Interval and Daily schedules
        /// use the first tick to stamp the current time instead of transmitting.
        /// </summary>
        static DateTime _lastTransmitTime = DateTime.MinValue;
        /// <summary>
        /// MinValue makes the first tick run CleanupFiles; after that it runs only when more than
        /// an hour has passed since the last cleanup.
        /// </summary>
        static DateTime _lastCleanupTime = DateTime.MinValue;

        #endregion

        #region Constructors

        static Server()
        {
            _defaultSchedule = AppConfig.CreateDefaultTransmitSchedule();
        }

        #endregion

        #region Private Helper Properties

        static ScanLog ScanLog
        {
            get
            {
                return ScanLog.Instance;
            }
        }

        #endregion

        #region Methods

        public static void Start()
        {
            // A Timer built with only a callback passes itself as the callback state, which
            // RunCallback compares with _runTimer. The first tick comes after one second, and the
            // Timeout.Infinite period makes the timer fire once until it is re-armed.
            if (_isRunning.ToggleValue(true))
            {
                _runTimer = new Timer(new TimerCallback(RunCallback));
                _runTimer.Change((int)TimeSpan.FromSeconds(1).TotalMilliseconds, Timeout.Infinite);
            }
        }

        public static void Stop()
        {
            if (_isRunning.ToggleValue(false))
            {
                // Clearing the field is what stops the loop: a pending callback's state no longer
                // equals _runTimer, so it neither runs nor re-arms.
                Interlocked.Exchange(ref _runTimer, null);
            }
        }

        public static bool IsRunning
        {
            get
            {
                return _isRunning.Value;
            }
        }

        private static void RunCallback(object state)
        {
            // state is the timer that fired, so a callback from a timer cleared by Stop fails this
            // test and exits.
            if ((state == _runTimer) && IsRunning)
            {
                try
                {
                    // Reloading on each tick picks up schedule and database changes saved
                    // elsewhere. A load that still fails after its retries throws and is logged by
                    // the catch below.
                    var config = AppConfig.Get(false); // Don't read from the cache.
                    if (config != null)
                    {
                        var sched = config.TransmitSchedule;
                        if (sched == null)
                            sched = _defaultSchedule;

                        bool isTime = false;

                        // Automatic transmits on every tick, which is about every 30 seconds.
                        if (sched.ScheduleType == ScheduleType.Automatic)
                            isTime = true;
                        else if (sched.ScheduleType == ScheduleType.Interval)
                        {
                            // Interval: the first tick only records the time. Later ticks transmit
                            // once strictly more than MinuteIntervalCount minutes have passed;
                            // with 60 and a transmit at 10:00, the next one happens at the first
                            // tick after 11:00.
                            if (_lastTransmitTime == DateTime.MinValue)
                                _lastTransmitTime = DateTime.Now;
                            else if (DateTime.Now.Subtract(_lastTransmitTime).TotalMinutes > sched.MinuteIntervalCount)
                                isTime = true;
                        }
                        else if (sched.ScheduleType == ScheduleType.Daily)
                        {
                            if (_lastTransmitTime == DateTime.MinValue)
                                _lastTransmitTime = DateTime.Now;
                            else
                            {
                                DateTime now = DateTime.Now;
                                // Daily: the run is due at the schedule's time of day on the day
                                // after the last transmit, using only the date of
                                // _lastTransmitTime and the time of DailyTime. For example, a last
                                // transmit at 14:30 with DailyTime 02:00 becomes due at 02:00 the
                                // next day.
                                DateTime start = new DateTime(_lastTransmitTime.Year, _lastTransmitTime.Month, _lastTransmitTime.Day, sched.DailyTime.Hour, sched.DailyTime.Minute, sched.DailyTime.Second).AddDays(1);
                                if (now >= start)
                                    isTime = true;
                            }
                        }

                        if (isTime)
                        {
                            Transmit(config);
                            // The time is stamped after Transmit returns even if some batches
                            // failed, because Transmit logs its failures internally.
                            _lastTransmitTime = DateTime.Now;
                        }

                        // Clean up files no longer needed.
                        if ((_lastCleanupTime == DateTime.MinValue) || (DateTime.Now.Subtract(_lastCleanupTime).TotalHours > 1))
                        {
                            CleanupFiles(config);
                            _lastCleanupTime = DateTime.Now;
                        }

                        // Check for updates.
                        CheckForUpdates(config);
                    }
                }
                catch (Exception exp)
                {
                    // Any exception from loading the settings or from the steps above ends up
                    // here, and the remaining steps of this tick are skipped.
                    ScanLog.Write(LogCategory, "Transmit Setup", exp);
                }
                finally
                {
                    // The timer is re-armed as a one-shot only after the work finishes, so a slow
                    // transmit delays the next tick rather than overlapping it. Nothing is
                    // re-armed once Stop has run.
                    if (IsRunning && (_runTimer != null))
                        _runTimer.Change((int)TimeSpan.FromSeconds(RunIntervalSeconds).TotalMilliseconds, Timeout.Infinite);
                }
            }
        }

        #region Private Data Transmit Methods

        /// <summary>
        /// Works through each registered database in two steps. First it asks the server which
        /// batches to restore and sets the local Uploaded ones back to Cancelled. Then it uploads,
        /// for every Cancelled batch, the images the server does not yet hold and marks the batch
        /// Uploaded. Failures are logged and handled per step, so one bad batch or database does
        /// not stop the others.
        /// </summary>
        internal static void Transmit(AppConfig config)
        {
            GALLENEXServerConnection conn = null;
            try
            {
                foreach (LoginInfo loginInfo in config.RegisteredDatabases)
                {
                    try
                    {
                        // Logins without a named database or without a login key are skipped.
                        if ((loginInfo.Database == null) || string.IsNullOrEmpty(loginInfo.Database.Name) ||
                            string.IsNullOrEmpty(loginInfo.LoginKey))
                            continue;

                        // Clear out any restore (next step) batches.
                        try
                        {
                            InitConnection(config, loginInfo, ref conn);
                            // Uploaded batches that the server lists for restore go back to
                            // Cancelled, so the loop below uploads them again within this same
                            // call.
                            foreach (string batchID in conn.ScanningService.GetRestoreToUploadBatches(loginInfo))
                            {
                                var batch = ScanBatches.LoadBatch(loginInfo.Database, batchID);
                                if (batch != null && batch.Status == ScanBatch.Statuses.Uploaded)
                                {
                                    batch.Status = ScanBatch.Statuses.Cancelled;
                                    ScanBatches.Save(batch);
                                }
                            }
                        }
                        catch (Exception exp)
                        {
                            // A failed restore step is logged and the connection is dropped, but
                            // this database's pending batches are still uploaded.
                            ScanLog.Write(LogCategory, "Transmit-Restore", exp);
                            ClearConnection(ref conn);
                        }

                        // Send scan batches pending transmit (Cancelled).
                        foreach (var scanBatch in ScanBatches.LoadBatchList(loginInfo.Database,
                                                                            ScanBatch.Statuses.Cancelled))
                        {
                            try
                            {
                                InitConnection(config, loginInfo, ref conn);

                                // Record which images have previously been uploaded.
                                string[] previouslyUploadedImages =
                                    conn.ScanningService.GetScanBatchUploads(loginInfo, scanBatch);
                                // Acts as a set of the image IDs the server already holds, so a
                                // batch that was interrupted part way resumes with only its
                                // missing images.
                                var prevImageMap = new Dictionary<string, string>();
                                foreach (string id in previouslyUploadedImages)
                                    prevImageMap[id] = id;

                                FileInfo[] imageFiles = ScanBatches.GetBatchImageFilePaths(config, scanBatch);
                                // When no image file list is returned, the batch is neither
                                // uploaded nor marked and stays pending.
                                if (imageFiles != null)
                                {
                                    var images = new List<ScanImage>(ImageTransmitCount);
                                    foreach (var fileInfo in imageFiles)
                                    {
                                        // The image ID is derived from the file name by
                                        // ScanBatches and has to match the IDs that the server
                                        // returns.
                                        string id = ScanBatches.GetImageID(fileInfo.Name);
                                        if (!prevImageMap.ContainsKey(id))
                                        {
                                            images.Add(new ScanImage(fileInfo.FullName, fileInfo.CreationTime));
                                            if (images.Count >= ImageTransmitCount)
                                            {
                                                // A false result aborts this batch through the
                                                // exception, so the batch stays Cancelled and is
                                                // retried on a later transmit.
                                                if (!conn.ScanningService.UploadImageFiles(loginInfo, scanBatch.ID.Value,
                                                                                            images.ToArray()))
                                                {
                                                    throw new InvalidOperationException("UploadImageFiles failed.");
                                                }
                                                images.Clear();
                                            }
                                        }
                                    }

                                    // Sends the last partial group of fewer than eight images.
                                    if (images.Count > 0)
                                        if (
                                            !conn.ScanningService.UploadImageFiles(loginInfo, scanBatch.ID.Value,
                                                                                    images.ToArray()))
                                        {
                                            throw new InvalidOperationException("UploadImageFiles failed.");
                                        }
                                    // The batch becomes Uploaded locally only when the server
                                    // confirms. Otherwise it stays Cancelled and is sent again
                                    // next time, skipping the images already uploaded.
                                    if (conn.ScanningService.MarkScanBatchUploaded(loginInfo, scanBatch.ID.Value))
                                    {
                                        scanBatch.Status = ScanBatch.Statuses.Uploaded;
                                        ScanBatches.Save(scanBatch);
                                    }
                                }
                            }
                            catch (Exception exp)
                            {
                                // The failure is logged for this batch only. Dropping the
                                // connection makes InitConnection reconnect for the next batch.
                                ScanLog.Write(LogCategory, "Transmit (Inner Loop 2)", exp);
                                ClearConnection(ref conn);
                            }
                        }
                    }
                    catch (Exception exp)
                    {
                        ScanLog.Write(LogCategory, "Transmit (Inner Loop 1)", exp);
                        ClearConnection(ref conn);
                    }
                }
            }
            catch (Exception exp)
            {
                ScanLog.Write(LogCategory, "Transmit (Outer Loop)", exp);
            }
            finally
            {
                // Disposes whatever connection is still open, whether the loop finished or failed.
                ClearConnection(ref conn);
            }
        }

        #endregion

        #region Private Install Update Methods

        /// <summary>
        /// Asks each distinct server URL once for an install package meant for this assembly's
        /// version. The first non-empty package is written to a temp file and handed to the
        /// installer, and the method then returns without checking the remaining servers.
        /// </summary>
        private static void CheckForUpdates(AppConfig config)
        {
            GALLENEXServerConnection conn = null;
            try
            {
                // Holds the URLs already checked. They are compared ignoring case, so two URLs
                // that differ only in letter case are checked once.
                Dictionary<string, string> map = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);

                foreach (LoginInfo loginInfo in config.RegisteredDatabases)
                {
                    try
                    {
                        if ((loginInfo.Database == null) || string.IsNullOrEmpty(loginInfo.Database.Name) ||
                            string.IsNullOrEmpty(loginInfo.LoginKey))
                            continue;

                        // Try to get/create the connection for this item.
                        string url = GALLENEXServerConnection.GetConnectionUrl(loginInfo);
                        // Skips logins whose URL resolves to nothing from either their
                        // registration or the app settings.
                        if (!string.IsNullOrEmpty(url) && !map.ContainsKey(url))
                        {
                            map.Add(url, url);

                            // This test and install process only needs to be done once per url/gallenex server.
                            // Once we know a newer version has been installed we can stop checking other items.
                            try
                            {
                                InitConnection(config, loginInfo, ref conn);
                            }
                            catch (Exception exp)
                            {
                                ScanLog.Write(LogCategory, "Install Update Check (Connection)", exp);
                                ClearConnection(ref conn);
                            }

                            // conn is null here when connecting failed, so the check is skipped
                            // for this URL. The URL stays in the map and is not tried again during
                            // this tick.
                            if (conn != null)
                            {
                                // Get the current install image (if any) an initiate install if needed.
                                string clientVersion =
                                    Assembly.GetExecutingAssembly().GetName().Version.ToString();
                                // Sends this assembly's version; a null or empty reply means there
                                // is no update to install.
                                byte[] binaryData = conn.ScanningService.CheckForInstallUpdate(clientVersion);
                                if ((binaryData != null) && (binaryData.Length > 0))
                                {
                                    // The package is saved to a new temp file, and the options ask
                                    // the installer to delete that file afterwards.
                                    string installFile = Path.GetTempFileName();
                                    File.WriteAllBytes(installFile, binaryData);
                                    binaryData = null; // Do this for memory management.

                                    InstallerOptions options = new InstallerOptions(Guid.NewGuid().ToString("N"), installFile);
                                    options.DeleteInstallPackageFile = true;
                                    // The install's next phase ends this process before it replaces its files.
                                    options.AllowSourceProcessShutdown = true;
                                    Installer.InitiateInstall(options);
                                    // The finally block below still disposes the connection on
                                    // this return.
                                    return; // This one call will "fix" everything.
                                }
                            }
                        }
                    }
                    catch (Exception exp)
                    {
                        ScanLog.Write(LogCategory, "Install Update Check (Inner Loop)", exp);
                        ClearConnection(ref conn);
                    }
                }
            }
            catch (Exception exp)
            {
                ScanLog.Write(LogCategory, "Install Update Check", exp);
            }
            finally
            {
                ClearConnection(ref conn);
            }
        }

        #endregion

        #region Private Helper Methods

        /// <summary>
        /// Keeps the caller's connection when it is still connected and targets the URL this login
        /// resolves to; otherwise it disposes that connection and opens a new one, whose
        /// constructor connects at once. Passing it by ref lets Transmit and CheckForUpdates carry
        /// one connection across logins and batches.
        /// </summary>
        private static void InitConnection(AppConfig config, LoginInfo loginInfo, ref GALLENEXServerConnection conn)
        {
            if (conn != null)
            {
                if (!conn.IsConnected || !conn.IsSameUrl(loginInfo))
                {
                    ClearConnection(ref conn);
                }
            }

            if (conn == null)
                conn = new GALLENEXServerConnection(config.InstanceID, loginInfo);
        }

        /// <summary>
        /// Disposes the connection and nulls the caller's variable, so the next InitConnection
        /// creates a fresh connection; a null input is ignored.
        /// </summary>
        private static void ClearConnection(ref GALLENEXServerConnection conn)
        {
            if (conn != null)
            {
                conn.Dispose();
                conn = null;
            }
        }

        private static void WriteImageFile(ELBEFEN.Dravimex.Coms.Serialization.BinarySerialization.BinaryWriter writer, object state)
        {
            string path = (string)state;
            using (var fsSource = File.Open(path, FileMode.Open, FileAccess.Read, FileShare.Read))
            {
                SerializerStream.WriteStream(writer, fsSource);
            }
        }
        #endregion

        #region Private File Cleanup Methods

        /// <summary>
        /// First deletes the batch files of Uploaded batches that are at least seven days old. Then
        /// it removes every image cache subfolder whose name has no matching batch file. An
        /// uploaded batch's images therefore survive until its batch file is purged and go at the
        /// first hourly cleanup after that. Each step swallows its own errors, so one locked file
        /// does not stop the rest.
        /// </summary>
        private static void CleanupFiles(AppConfig config)
        {
            foreach (var loginInfo in config.RegisteredDatabases)
            {
                try
                {
                    // Delete uploaded batch files (if older than a week).
                    foreach (var batch in ScanBatches.LoadBatchList(loginInfo.Database, ScanBatch.Statuses.Uploaded))
                    {
                        try
                        {
                            // Only batches still in Uploaded status are considered, and a batch
                            // file that is already gone is skipped.
                            FileInfo f = ScanBatches.GetBatchFileInfo(batch);
                            if (f.Exists)
                            {
                                // Ensure file is older than 7 days.
                                if (DateTime.Now.Subtract(f.CreationTime).TotalDays >= PurgeScanBatchThresholdDays)
                                    f.Delete();
                            }
                        }
                        catch
                        {
                        }
                    }

                    // Delete old folders of cached images.
                    var imageCacheDir = new DirectoryInfo(ScanBatches.GetImageCacheDirectory(config, loginInfo.Database));
                    // Folder names are treated as batch IDs, and a folder is deleted together with
                    // its contents only when no batch file exists for that ID.
                    if (imageCacheDir.Exists)
                    {
                        foreach (var dir in imageCacheDir.GetDirectories())
                        {
                            try
                            {
                                if (!ScanBatches.GetBatchFileInfo(loginInfo.Database, dir.Name).Exists)
                                    dir.Delete(true);
                            }
                            catch
                            {
                            }
                        }
                    }
                }
                catch
                {
                }
            }
        }

        #endregion

        #endregion
    }
}
