/*
 * An exception whose Message is always the same fixed text saying the channel is closed.
 */
namespace ELBEFEN.Dravimex.Coms.Transmission
{
    using System;
    using ELBEFEN.Dravimex.Coms.Serialization;

    [Serializable]
    public class ChannelClosedException : SerializableException
    {
        public ChannelClosedException()
        { }

        public override string Message
        {
            get { return "The channel is closed."; }
        }
    }
}
