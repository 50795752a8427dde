using System;
using ELBEFEN.Dravimex.Coms.Serialization;

namespace ELBEFEN.Dravimex.Coms
{
    /// <summary>
    /// Sent by a client after the reserved connection type byte 255, so the host (or a relay) can
    /// pick a handler or target by application name and connection id.
    /// </summary>
    public class ConnectionTypeDescriptor : ISerializableEx
    {
        private string _applicationName;
        private Guid _connectionID;

        public ConnectionTypeDescriptor(string applicationName, Guid connectionID)
        {
            _applicationName = applicationName;
            _connectionID = connectionID;
        }

        public string ApplicationName
        {
            get { return _applicationName; }
        }

        public Guid ConnectionID
        {
            get { return _connectionID; }
        }

        void ISerializableEx.Serialize(SerializationWriter writer, object state)
        {
            writer.WriteString(_applicationName);
            writer.WriteByteArray(_connectionID.ToByteArray());
        }

        void ISerializableEx.Deserialize(SerializationReader reader, object state)
        {
            _applicationName = reader.ReadString();
            _connectionID = new Guid(reader.ReadByteArray());
        }
    }
}
