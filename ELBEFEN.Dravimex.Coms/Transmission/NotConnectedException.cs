namespace ELBEFEN.Dravimex.Coms.Transmission
{
    using ELBEFEN.Dravimex.Coms.Serialization;

    [System.Serializable]
    public class NotConnectedException : SerializableException
    {
        /// <summary>
        /// Initialises the <see cref="NotConnectedException"/>.
        /// </summary>
        public NotConnectedException()
        { }

        /// <summary>
        /// A message describing this exception.
        /// </summary>
        public override string Message
        {
            // A fixed message, so ReadException can rebuild this exception from its default
            // constructor when the message matches.
            get { return "The connection is closed or has not been established."; }
        }
    }
}
