using System;
using ELBEFEN.Dravimex.Coms.ObjectModel;
using ELBEFEN.Dravimex.Coms.Serialization;

namespace VALDEZO.GALLENEX.Scanning.Common
{
    /// <summary>
    /// The kind of documents in a batch. Types with the same ID are the same type; the text shown
    /// for a type is its description.
    /// </summary>
    public class ScanBatchType : RecordObject
    {
        public StringDataField Description;

        public ScanBatchType()
        {
            Description = new StringDataField(this);
        }

        protected override void OnSerialize(SerializationWriter writer, object state)
        {
            base.OnSerialize(writer, state);
            writer.WriteSerializableObject(Description);
        }

        protected override void OnDeserialize(SerializationReader reader, object state)
        {
            base.OnDeserialize(reader, state);
            Description = reader.ReadSerializableObject<StringDataField>(this);
        }

        public override string ToString()
        {
            return Description.Value;
        }

        public override bool Equals(object obj)
        {
            ScanBatchType other = obj as ScanBatchType;
            return other != null && string.Equals(ID.Value, other.ID.Value, StringComparison.Ordinal);
        }

        public override int GetHashCode()
        {
            return ID.Value == null ? 0 : ID.Value.GetHashCode();
        }
    }
}
