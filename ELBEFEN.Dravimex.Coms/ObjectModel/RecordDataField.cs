using ELBEFEN.Dravimex.Coms.ObjectModel.RealTimeSync;
using ELBEFEN.Dravimex.Coms.Serialization;

namespace ELBEFEN.Dravimex.Coms.ObjectModel
{
    /// <summary>
    /// Represents a field within an <see cref="IDataFieldOwner" />.
    /// </summary>
    public class RecordDataField<TRecord> : GenericDataField<TRecord> where TRecord : RecordObject, new()
    {
        public RecordDataField(IDataFieldOwner owner) : base(owner) { }

        protected override TRecord DefaultValue { get { return null; } }

        protected override void SerializeValue(SerializationWriter writer, TRecord value)
        {
            // This writes the field's current Value rather than the value argument passed in.
            writer.WriteSerializableObject(Value);
        }

        protected override TRecord DeserializeValue(SerializationReader reader) { return reader.ReadSerializableObject<TRecord>(); }

        /// <summary>
        /// Records are compared by identity, so only assigning a different instance counts as a
        /// change.
        /// </summary>
        protected override bool ValuesEqual(TRecord value1, TRecord value2)
        {
            return ReferenceEquals(value1, value2);
        }

        /// <summary>
        /// Assigns a new record only when the field holds none, which counts as a change.
        /// </summary>
        public void EnsureInstance() { if (Value == null) Value = new TRecord(); }
    }
}
