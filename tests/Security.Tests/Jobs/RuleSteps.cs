/*
 * Checks the scheduling, batch status, image and cleanup rules inside the program's own domain,
 * with each step given the port that the settings file names for the server. The steps reach
 * Server's private static fields and methods by reflection. That lets them fire a single timer
 * run, move the last transmit time or run cleanup exactly when they choose. They then read the
 * outcome from counts of server calls and from each batch's status on disk. Within a step the call
 * counts only grow, so each assertion states a running total.
 */
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using VALDEZO.GALLENEX.Scanning;
using VALDEZO.GALLENEX.Scanning.Common;
using VALDEZO.GALLENEX.Scanning.Objects;
using VALDEZO.GALLENEX.Scanning.Service;
using VALDEZO.GALLENEX.Scanning.Settings;
using VALDEZO.GALLENEX.Scanning.UI;
using Xunit;
using Statuses = VALDEZO.GALLENEX.Scanning.Common.ScanBatch.Statuses;

namespace Security.Tests.Jobs
{
    /// <summary>
    /// The rules the jobs rest on, run like the jobs in a program folder of their own.
    /// </summary>
    public static class RuleSteps
    {
        private const BindingFlags Static = BindingFlags.Static | BindingFlags.NonPublic;

        /// <summary>
        /// One run of the service's timer, as the timer calls it.
        /// </summary>
        private static void ServiceTick()
        {
            typeof(Server).GetMethod("RunCallback", Static).Invoke(null, new object[] { typeof(Server).GetField("_runTimer", Static).GetValue(null) });
        }

        /// <summary>
        /// Counts calls to GetRestoreToUploadBatches; the totals asserted in Schedule treat one
        /// such call as one transmit.
        /// </summary>
        private static int Transmits()
        {
            return Env.ServerCalls("GetRestoreToUploadBatches");
        }

        public static void Schedule(int port)
        {
            Env.StartServer(port);
            Env.Register();
            // The service is running, with a timer that never fires by itself.
            object running = typeof(Server).GetField("_isRunning", Static).GetValue(null);
            // If the field holds a struct, GetValue returns a boxed copy, so ToggleValue changes
            // only that box and the SetValue below is what writes the change back into Server.
            running.GetType().GetMethod("ToggleValue").Invoke(running, new object[] { true });
            typeof(Server).GetField("_isRunning", Static).SetValue(null, running);
            typeof(Server).GetField("_runTimer", Static).SetValue(null, new Timer(state => { }));
            FieldInfo last = typeof(Server).GetField("_lastTransmitTime", Static);

            // Automatic: every run.
            AppConfig.Get().TransmitSchedule = new TransmitSchedule { ScheduleType = ScheduleType.Automatic };
            AppConfig.Save();
            ServiceTick();
            ServiceTick();
            Assert.Equal(2, Transmits());

            // Interval: not at the first run, once the interval has passed, then not again until it
            // has passed again.
            AppConfig.Get().TransmitSchedule = new TransmitSchedule { ScheduleType = ScheduleType.Interval, MinuteIntervalCount = 60 };
            AppConfig.Save();
            last.SetValue(null, DateTime.MinValue);
            ServiceTick();
            Assert.Equal(2, Transmits());
            // 61 minutes ago is past the 60-minute interval, so this tick transmits and the count
            // goes from 2 to 3.
            last.SetValue(null, DateTime.Now.AddMinutes(-61));
            ServiceTick();
            Assert.Equal(3, Transmits());
            // The count stays at 3 only if the transmit at the previous tick moved
            // _lastTransmitTime to about now.
            ServiceTick();
            Assert.Equal(3, Transmits());

            // Daily: once the day after the last transmit has reached the time, then not again that day.
            AppConfig.Get().TransmitSchedule = new TransmitSchedule { ScheduleType = ScheduleType.Daily, DailyTime = new DateTime(1, 1, 1, 2, 0, 0) };
            AppConfig.Save();
            last.SetValue(null, DateTime.MinValue);
            ServiceTick();
            Assert.Equal(3, Transmits());
            // The last transmit was two days ago, so the day after it is yesterday. 02:00
            // yesterday has passed whatever the time is now, so the tick transmits and the count
            // goes from 3 to 4.
            last.SetValue(null, DateTime.Now.AddDays(-2));
            ServiceTick();
            Assert.Equal(4, Transmits());
            ServiceTick();
            Assert.Equal(4, Transmits());
        }

        public static void BatchStatusLife(int port)
        {
            Env.StartServer(port);
            LoginInfo clinic = Env.Register();
            // Left by a scan that never finished: with pages, and without.
            ScanBatch scanned = Env.Batch(clinic.Database, Statuses.Created, 2);
            ScanBatch empty = Env.Batch(clinic.Database, Statuses.Created, 0);
            // A batch just made by ScanBatches.Create is also Created, so Created is the state
            // that a scan stopped early leaves behind.
            Assert.Equal(Statuses.Created, ScanBatches.Create(clinic.Database, ScanBatchTypes.All[0]).Status);

            // The program recovers them at its start.
            MainForm main = Env.OpenMainForm();
            // Start-up recovery keeps the batch with 2 pages as Pending and removes the empty one,
            // so StatusOnDisk reads null for it.
            Assert.Equal(Statuses.Pending, Env.StatusOnDisk(scanned));
            Assert.Null(Env.StatusOnDisk(empty));

            main.AcceptBatch(ScanBatches.LoadBatch(clinic.Database, scanned.ID.Value));
            Assert.Equal(Statuses.Accepted, Env.StatusOnDisk(scanned));
            // Once the batch is accepted, a second accept and a delete are both refused with
            // ApplicationException, even when given the older in-memory object.
            Assert.Throws<ApplicationException>(() => main.AcceptBatch(scanned));
            Assert.Throws<ApplicationException>(() => main.DeleteBatch(scanned, false));
            main.Close();

            Server.Transmit(AppConfig.Get());
            Assert.Equal(Statuses.Uploaded, Env.StatusOnDisk(scanned));

            // Sent again when the server asks for it.
            File.WriteAllText(Path.Combine(Env.Base, "Server", "Data", "Clinic", scanned.ID.Value, "restore"), string.Empty);
            Server.Transmit(AppConfig.Get());
            Assert.Equal(Statuses.Uploaded, Env.StatusOnDisk(scanned));
            Assert.Equal(2, Env.ServerCalls("MarkScanBatchUploaded", scanned.ID.Value));
        }

        public static void SplitAndConvertImages(int port)
        {
            string folder = Path.Combine(Env.Base, "Pages");
            string multi = Path.Combine(folder, "scan.tif");
            // Makes three 16×8 pages. Page 2 is read back below with red 0x80, and page 3, after
            // JPEG conversion, near 0xF0.
            Env.MultiPageTiff(multi, 16, 8, 0x10, 0x80, 0xF0);
            string single = Path.Combine(folder, "single.tif");
            Env.MultiPageTiff(single, 16, 8, 0x40);

            // Expansion writes the pages as scan.001 to scan.003 beside the source and deletes the
            // multipage file. A one-page TIFF is not expanded and stays where it is.
            Globals.MultipageImageExpansionInfo info = Globals.ExpandMultipageImage(multi);
            Assert.True(info.ImageExpanded);
            Assert.Equal(new[] { "scan.001", "scan.002", "scan.003" }, info.ExpandedImageFileNames.Select(Path.GetFileNameWithoutExtension));
            Assert.False(File.Exists(multi));
            using (var page = new Bitmap(info.ExpandedImageFileNames[1]))
            {
                Assert.Equal(new Size(16, 8), page.Size);
                Assert.Equal(0x80, page.GetPixel(3, 3).R);
            }
            Assert.False(Globals.ExpandMultipageImage(single).ImageExpanded);
            Assert.True(File.Exists(single));

            // Converting page 3 at quality 90 appends .jpg to the whole file name, giving
            // scan.003.jpg. JPEG loss can move red away from 0xF0, hence the accepted range of
            // 0xE8 to 0xFF.
            string jpeg = Globals.ConvertFileToJpeg(info.ExpandedImageFileNames[2], 90);
            Assert.Equal("scan.003.jpg", Path.GetFileName(jpeg));
            using (var page = new Bitmap(jpeg))
            {
                Assert.Equal(ImageFormat.Jpeg.Guid, page.RawFormat.Guid);
                Assert.InRange(page.GetPixel(8, 4).R, 0xE8, 0xFF);
            }
            // JPEG and PNG count as compressed and are left as they are.
            Assert.True(Globals.IsCompressedFile(jpeg));
            Assert.True(Globals.IsCompressedFile("page.PNG"));
            Assert.False(Globals.IsCompressedFile(single));
        }

        public static void CleanupByAge(int port)
        {
            LoginInfo clinic = Env.Registered("Clinic");
            ScanBatch week = Env.Batch(clinic.Database, Statuses.Uploaded, 1);
            // Seven days and one minute is just past a week, so this uploaded batch is removed
            // along with its images. The six-day batch is kept, and the accepted batch stays even
            // at thirty days, so age alone does not remove it.
            File.SetLastWriteTime(ScanBatches.GetBatchFilePath(week), DateTime.Now.AddDays(-7).AddMinutes(-1));
            ScanBatch recent = Env.Batch(clinic.Database, Statuses.Uploaded, 1);
            File.SetLastWriteTime(ScanBatches.GetBatchFilePath(recent), DateTime.Now.AddDays(-6));
            ScanBatch waiting = Env.Batch(clinic.Database, Statuses.Accepted, 1);
            File.SetLastWriteTime(ScanBatches.GetBatchFilePath(waiting), DateTime.Now.AddDays(-30));

            typeof(Server).GetMethod("CleanupFiles", Static).Invoke(null, new object[] { AppConfig.Get() });

            // An uploaded batch goes once it is a week old, with its images.
            Assert.Null(Env.StatusOnDisk(week));
            Assert.False(Directory.Exists(ScanBatches.GetBatchImageDirectory(AppConfig.Get(), week)));
            Assert.Equal(Statuses.Uploaded, Env.StatusOnDisk(recent));
            Assert.True(Directory.Exists(ScanBatches.GetBatchImageDirectory(AppConfig.Get(), recent)));
            Assert.Equal(Statuses.Accepted, Env.StatusOnDisk(waiting));
            Assert.True(Directory.Exists(ScanBatches.GetBatchImageDirectory(AppConfig.Get(), waiting)));
        }
    }
}
