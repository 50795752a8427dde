using ELBEFEN.Dravimex.Coms.Serialization;

namespace ELBEFEN.Dravimex.Coms
{
    /// <summary>
    /// Describes a custom channel opened with OpenRemoteChannel; the receiving connection gets it
    /// in OnAcceptRemoteChannel. It travels as an abstract object, so subclasses add their data
    /// by overriding OnSerialize and OnDeserialize.
    /// </summary>
    public class ChannelDescriptor : ISerializableEx
    {
        protected virtual void OnSerialize(SerializationWriter writer, object state)
        {
        }

        protected virtual void OnDeserialize(SerializationReader reader, object state)
        {
        }

        void ISerializableEx.Serialize(SerializationWriter writer, object state)
        {
            OnSerialize(writer, state);
        }

        void ISerializableEx.Deserialize(SerializationReader reader, object state)
        {
            OnDeserialize(reader, state);
        }
    }

    /// <summary>
    /// Describes a sub-connection requested with OpenSubConnection; the receiving connection gets
    /// it in OnAcceptSubConnection.
    /// </summary>
    public class SubConnectionDescriptor : ChannelDescriptor
    {
    }
}
