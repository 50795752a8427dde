/*
 * Checks that the scanning contract types survive a binary write and read and keep their equality
 * and text rules. RoundTrip writes with the binary writer into a memory stream and reads from an
 * array of its bytes, so each test compares against a separate instance. The tests cover a scan
 * batch with its agent, status, type and database, the login info, a transmit schedule, a scan
 * image built from a temporary file, and the aliases among the batch status names.
 */
using System;
using System.IO;
using ELBEFEN.Dravimex.Coms.Serialization;
using VALDEZO.GALLENEX.Scanning.Common;
using Xunit;
using ComsBinaryReader = ELBEFEN.Dravimex.Coms.Serialization.BinarySerialization.BinaryReader;
using ComsBinaryWriter = ELBEFEN.Dravimex.Coms.Serialization.BinarySerialization.BinaryWriter;

namespace Security.Tests.Contract
{
    public class ContractSerializationTests
    {
        private static T RoundTrip<T>(T value) where T : ISerializableEx
        {
            var stream = new MemoryStream();
            var writer = new ComsBinaryWriter(stream);
            writer.WriteSerializableObject(value);
            // ToArray takes the written bytes, so the reader needs no rewind of the stream.
            return new ComsBinaryReader(stream.ToArray()).ReadSerializableObject<T>();
        }

        /// <summary>
        /// Builds a batch type with the given ID and description for the equality checks.
        /// </summary>
        private static ScanBatchType BatchType(string id, string description)
        {
            var type = new ScanBatchType();
            type.ID.Value = id;
            type.Description.Value = description;
            return type;
        }

        [Fact]
        public void ScanBatchAndItsPartsKeepValuesEqualityAndText()
        {
            var database = new GALLENEXDatabase("Clinic", "Main clinic");
            var batch = new ScanBatch();
            batch.ID.Value = Guid.NewGuid().ToString("N");
            batch.Agent = new AgentInfo { AgentInstanceID = Guid.NewGuid(), MachineName = "PC1", OsSerialNumber = "SN" };
            batch.Status = ScanBatch.Statuses.Accepted;
            batch.TimeStarted.Value = new DateTime(2026, 3, 7, 10, 30, 0);
            batch.BatchType = BatchType("2", "Encounter Forms");
            batch.Database = database;
            batch.WindowsUser.Value = "anna";
            batch.UserComments.Value = "two pages";

            var copy = RoundTrip(batch);

            Assert.Equal(batch.ID.Value, copy.ID.Value);
            Assert.Equal(batch.Agent.AgentInstanceID, copy.Agent.AgentInstanceID);
            Assert.Equal("PC1", copy.Agent.MachineName);
            Assert.Equal(ScanBatch.Statuses.Accepted, copy.Status);
            Assert.Equal(batch.TimeStarted.Value, copy.TimeStarted.Value);
            Assert.Equal("anna", copy.WindowsUser.Value);
            Assert.Equal("two pages", copy.UserComments.Value);
            // A combo box finds the loaded copy's type and database among its own items.
            Assert.Equal((object)batch.BatchType, copy.BatchType);
            Assert.Equal("Encounter Forms", copy.BatchType.ToString());
            // Uses the overloaded ==, which must hold between a read copy and the original
            // database.
            Assert.True(copy.Database == database);
            // Text is the name, a dash and the description.
            Assert.Equal("Clinic - Main clinic", copy.Database.ToString());

            // The database is identified by its name alone, ignoring case.
            Assert.True(new GALLENEXDatabase("CLINIC", null) == database);
            // Hash codes must match for databases that compare equal, here names differing only in
            // case.
            Assert.Equal(database.GetHashCode(), new GALLENEXDatabase("CLINIC", null).GetHashCode());
            Assert.False(new GALLENEXDatabase("Other", "Main clinic") == database);
            // An equal description is not enough: a type with another ID is not equal.
            Assert.False(BatchType("3", "Encounter Forms").Equals(batch.BatchType));
        }

        [Fact]
        public void LoginInfoKeepsKeyAndEqualsRegistrationOfSameDatabase()
        {
            // Built from a registration URL, a database and a login key.
            var login = new LoginInfo("tcp://127.0.0.1:7000", new GALLENEXDatabase("Clinic", "Main"), "KEY1");

            var copy = RoundTrip(login);

            Assert.Equal("KEY1", copy.LoginKey);
            Assert.Equal("tcp://127.0.0.1:7000", copy.RegistrationUrl);
            // A read copy equals the original.
            Assert.True(copy == login);
            // With a null URL, no key and only the database name in other case, it still equals
            // the login, so equality rests on the database.
            Assert.True(new LoginInfo(null, new GALLENEXDatabase("clinic", null)) == login);
            Assert.False(new LoginInfo("tcp://127.0.0.1:7000", new GALLENEXDatabase("Other", "Main"), "KEY1") == login);
            // Comparing with null returns false.
            Assert.False(login == null);
        }

        [Fact]
        public void TransmitScheduleRoundTrips()
        {
            // DailyTime carries only a time of day on the minimal date.
            var schedule = new TransmitSchedule { ScheduleType = ScheduleType.Interval, MinuteIntervalCount = 15, DailyTime = new DateTime(1, 1, 1, 2, 0, 0) };

            var copy = RoundTrip(schedule);

            Assert.Equal(ScheduleType.Interval, copy.ScheduleType);
            Assert.Equal(15, copy.MinuteIntervalCount);
            Assert.Equal(schedule.DailyTime, copy.DailyTime);
        }

        [Fact]
        public void ScanImageCarriesTheFileBytesUnderItsFileName()
        {
            // A random file name keeps parallel runs apart; the .jpg extension is kept.
            string path = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + ".jpg");
            File.WriteAllBytes(path, new byte[] { 1, 2, 3, 250 });
            try
            {
                // The image reads the file's bytes when created, so the copy still holds them
                // after the file is deleted.
                var image = new ScanImage(path, new DateTime(2026, 3, 7));
                var copy = RoundTrip(image);

                // The ID is derived from the file name alone, not the full temporary path.
                Assert.Equal(ScanImage.GetID(Path.GetFileName(path)), copy.ID);
                Assert.Equal(new byte[] { 1, 2, 3, 250 }, copy.Data);
                Assert.Equal(new DateTime(2026, 3, 7), copy.CreationTime);
            }
            finally
            {
                File.Delete(path);
            }
        }

        [Fact]
        public void StatusNamesMeanTheFourStates()
        {
            // Created → Pending → Accepted → Uploaded, whichever name a part of the program uses.
            Assert.Equal(ScanBatch.Statuses.Created, ScanBatch.Statuses.OpenNotScanning);
            // Each alias equals one of the four states, and ToString gives the state's own name,
            // such as "Accepted" for Cancelled.
            Assert.Equal(ScanBatch.Statuses.Pending, ScanBatch.Statuses.Unaccepted);
            Assert.Equal(ScanBatch.Statuses.Pending, ScanBatch.Statuses.ReadyStatus);
            Assert.Equal(ScanBatch.Statuses.Accepted, ScanBatch.Statuses.Cancelled);
            Assert.Equal("Accepted", ScanBatch.Statuses.Cancelled.ToString());
            Assert.Equal("Created", ScanBatch.Statuses.OpenNotScanning.ToString());
        }
    }
}
