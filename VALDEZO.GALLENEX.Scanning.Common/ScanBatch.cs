using System;
using ELBEFEN.Dravimex.Coms.ObjectModel;
using ELBEFEN.Dravimex.Coms.Serialization;

namespace VALDEZO.GALLENEX.Scanning.Common
{
    /// <summary>
    /// A batch of scanned or imported pages for one database. Its ID is a GUID in "N" format.
    /// </summary>
    public class ScanBatch : RecordObject
    {
        /// <summary>
        /// A batch goes Created (saved before scanning) → Pending (scanned or imported, waiting for
        /// review) → Accepted (waiting for the upload service) → Uploaded. The other names are the
        /// ones parts of the program use for these same four states.
        /// </summary>
        public enum Statuses
        {
            // The declaration order decides which name ToString gives; this order gives the first
            // name of each state above.
            OpenNotScanning = 0,
            Created = 0,
            Unaccepted = 1,
            Pending = 1,
            ReadyStatus = 1,
            Accepted = 2,
            Cancelled = 2,
            Uploaded = 3
        }

        public DateTimeDataField TimeStarted;
        public StringDataField WindowsUser;
        public StringDataField UserComments;

        private Statuses _status;
        private AgentInfo _agent;
        private ScanBatchType _batchType;
        private GALLENEXDatabase _database;

        public ScanBatch()
        {
            TimeStarted = new DateTimeDataField(this);
            WindowsUser = new StringDataField(this);
            UserComments = new StringDataField(this);
        }

        public Statuses Status
        {
            get { return _status; }
            set { _status = value; }
        }

        public AgentInfo Agent
        {
            get { return _agent; }
            set { _agent = value; }
        }

        public ScanBatchType BatchType
        {
            get { return _batchType; }
            set { _batchType = value; }
        }

        public GALLENEXDatabase Database
        {
            get { return _database; }
            set { _database = value; }
        }

        protected override void OnSerialize(SerializationWriter writer, object state)
        {
            base.OnSerialize(writer, state);
            writer.WriteSerializableObject(TimeStarted);
            writer.WriteSerializableObject(WindowsUser);
            writer.WriteSerializableObject(UserComments);
            writer.WriteEnumInteger(_status);
            writer.WriteSerializableObject(_agent);
            writer.WriteSerializableObject(_batchType);
            writer.WriteSerializableObject(_database);
        }

        protected override void OnDeserialize(SerializationReader reader, object state)
        {
            base.OnDeserialize(reader, state);
            TimeStarted = reader.ReadSerializableObject<DateTimeDataField>(this);
            WindowsUser = reader.ReadSerializableObject<StringDataField>(this);
            UserComments = reader.ReadSerializableObject<StringDataField>(this);
            _status = reader.ReadEnumInteger<Statuses>();
            _agent = reader.ReadSerializableObject<AgentInfo>();
            _batchType = reader.ReadSerializableObject<ScanBatchType>();
            _database = reader.ReadSerializableObject<GALLENEXDatabase>();
        }
    }
}
