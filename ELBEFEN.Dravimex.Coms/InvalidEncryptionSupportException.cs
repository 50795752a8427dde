/*
 * An exception type that adds no state and passes its message to SerializableException for its own
 * serialization format.
 */
namespace ELBEFEN.Dravimex.Coms {
    using ELBEFEN.Dravimex.Coms.Serialization;

    [System.Serializable]
    public class InvalidEncryptionSupportException : SerializableException {
        /// <summary>
        /// The parameterless constructor is protected.
        /// </summary>
        protected InvalidEncryptionSupportException()
            : base() { }

        /// <summary>
        /// A non-empty message is serialized with the exception, while a null or empty one writes
        /// only the flag.
        /// </summary>
        public InvalidEncryptionSupportException(string message)
            : base(message) {
        }
    }
}
