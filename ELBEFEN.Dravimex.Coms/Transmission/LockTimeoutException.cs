namespace ELBEFEN.Dravimex.Coms.Transmission
{
    using ELBEFEN.Dravimex.Coms.Serialization;

    [System.Serializable]
    public class LockTimeoutException : SerializableException
    {
        /// <summary>
        /// Initialises the <see cref="LockTimeoutException"/>.
        /// </summary>
        public LockTimeoutException()
        { }

        /// <summary>
        /// A message describing this exception.
        /// </summary>
        public override string Message
        {
            // A fixed message, so ReadException can rebuild this exception from its default
            // constructor when the message matches.
            get { return "The stream provider is locked or non-responsive."; }
        }
    }
}
