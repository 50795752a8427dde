/*
 * Carries an exception's message through SerializationWriter and SerializationReader: OnSerialize
 * writes a boolean flag and, only when it is true, the message; OnDeserialize reads them back in
 * that order into _message, which Message prefers over the base message. SetExceptionInfo also
 * fills _message and sets the flag.
 */
namespace ELBEFEN.Dravimex.Coms.Serialization {
    using System;
    using ELBEFEN.Dravimex.Coms.Transmission;

    [System.Serializable]
    public class SerializableException : Exception, ISerializableEx, IStreamReadableException {
        string _message;
        /// <summary>
        /// True only after construction with a non-empty message, after deserializing a true flag,
        /// or after SetExceptionInfo.
        /// </summary>
        bool _serializeMessage = false;

        public SerializableException() : base() { }

        public SerializableException(string message)
            : base(message) {
            _serializeMessage = !string.IsNullOrEmpty(message);
        }

        protected virtual void OnSerialize(SerializationWriter writer, object state) {
            writer.WriteBoolean(this.SerializeMessage);
            if (this.SerializeMessage)
                writer.WriteString(this.Message);
        }
        /// <summary>
        /// Reads must mirror OnSerialize's order, so overriding one needs a matching override of
        /// the other.
        /// </summary>
        protected virtual void OnDeserialize(SerializationReader reader, object state) {
            bool serializeMessage = reader.ReadBoolean();
            this.SerializeMessage = serializeMessage;

            if (serializeMessage)
                _message = reader.ReadString();
        }

        #region Properties

        public override string Message {
            get {
                // Null until deserialization or SetExceptionInfo supplies a message, so a
                // constructor message comes from the base class.
                if (_message == null)
                    return base.Message;

                return _message;
            }
        }

        protected virtual bool SerializeMessage {
            get {
                return _serializeMessage;
            }
            set {
                _serializeMessage = value;
            }
        }

        #endregion

        #region ISerializableEx Members

        void ISerializableEx.Serialize(SerializationWriter writer, object state) {
            this.OnSerialize(writer, state);
        }

        void ISerializableEx.Deserialize(SerializationReader reader, object state) {
            this.OnDeserialize(reader, state);
        }

        #endregion

        #region IStreamReadableException Members

        void IStreamReadableException.SetExceptionInfo(string message) {
            _message = message;
            _serializeMessage = true;
        }
        #endregion
    }
}
