/*
 * Holds the identity of the machine a batch comes from and carries it through the Dravimex
 * serialization stream. OnSerialize and OnDeserialize must keep the same order: base data, the
 * instance GUID, the machine name and then the OS serial number.
 */
using System;
using ELBEFEN.Dravimex.Coms.ObjectModel;
using ELBEFEN.Dravimex.Coms.Serialization;

namespace VALDEZO.GALLENEX.Scanning.Common
{
    /// <summary>
    /// The scanning agent (machine) a batch comes from.
    /// </summary>
    public class AgentInfo : VersionSerializableObject
    {
        private Guid _agentInstanceID;
        private string _machineName;
        private string _osSerialNumber;

        public Guid AgentInstanceID
        {
            get { return _agentInstanceID; }
            set { _agentInstanceID = value; }
        }

        public string MachineName
        {
            get { return _machineName; }
            set { _machineName = value; }
        }

        public string OsSerialNumber
        {
            get { return _osSerialNumber; }
            set { _osSerialNumber = value; }
        }

        protected override void OnSerialize(SerializationWriter writer, object state)
        {
            base.OnSerialize(writer, state);
            // The GUID goes out as its 16 raw bytes with no length prefix, so the read side must
            // ask for exactly that many.
            writer.WriteByteArrayWithoutLength(_agentInstanceID.ToByteArray());
            writer.WriteString(_machineName);
            writer.WriteString(_osSerialNumber);
        }

        protected override void OnDeserialize(SerializationReader reader, object state)
        {
            base.OnDeserialize(reader, state);
            // Reads back the fixed 16 bytes; any other count would shift the two strings that
            // follow.
            _agentInstanceID = new Guid(reader.ReadByteArrayWithLength(16));
            _machineName = reader.ReadString();
            _osSerialNumber = reader.ReadString();
        }
    }
}
