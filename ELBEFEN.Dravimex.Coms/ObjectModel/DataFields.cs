/*
 * Seven concrete field types, each overriding the same three members of GenericDataField<T>: a
 * default value, a write call on SerializationWriter and a read call on SerializationReader. Every
 * constructor only passes its IDataFieldOwner to the base. A value leaves through SerializeValue
 * and comes back through DeserializeValue, so each class uses the same type on both sides, for
 * example WriteDecimal with ReadDecimal.
 */
using System;
using ELBEFEN.Dravimex.Coms.Serialization;

namespace ELBEFEN.Dravimex.Coms.ObjectModel
{
    // The field types RecordObject creates and reads by known type (CreateDataField, ReadDataField).

    public class StringDataField : GenericDataField<string>
    {
        public StringDataField(IDataFieldOwner owner) : base(owner) { }
        /// <summary>
        /// String is the only type here with a null default; each other field defaults to its value
        /// type's zero, false or minimum.
        /// </summary>
        protected override string DefaultValue { get { return null; } }
        /// <summary>
        /// The write and read calls must stay paired; reading a string back with a different reader
        /// method would not return the value that was written.
        /// </summary>
        protected override void SerializeValue(SerializationWriter writer, string value) { writer.WriteString(value); }
        protected override string DeserializeValue(SerializationReader reader) { return reader.ReadString(); }
    }

    public class DateTimeDataField : GenericDataField<DateTime>
    {
        public DateTimeDataField(IDataFieldOwner owner) : base(owner) { }
        /// <summary>
        /// DateTime.MinValue, the smallest DateTime, is the default because a non-nullable DateTime
        /// has no null.
        /// </summary>
        protected override DateTime DefaultValue { get { return DateTime.MinValue; } }
        protected override void SerializeValue(SerializationWriter writer, DateTime value) { writer.WriteDateTime(value); }
        protected override DateTime DeserializeValue(SerializationReader reader) { return reader.ReadDateTime(); }
    }

    public class IntegerDataField : GenericDataField<int>
    {
        public IntegerDataField(IDataFieldOwner owner) : base(owner) { }
        protected override int DefaultValue { get { return 0; } }
        protected override void SerializeValue(SerializationWriter writer, int value) { writer.WriteInteger(value); }
        protected override int DeserializeValue(SerializationReader reader) { return reader.ReadInteger(); }
    }

    public class LongDataField : GenericDataField<long>
    {
        public LongDataField(IDataFieldOwner owner) : base(owner) { }
        /// <summary>
        /// The int literal 0 widens implicitly to long, so the default is long zero.
        /// </summary>
        protected override long DefaultValue { get { return 0; } }
        protected override void SerializeValue(SerializationWriter writer, long value) { writer.WriteLong(value); }
        protected override long DeserializeValue(SerializationReader reader) { return reader.ReadLong(); }
    }

    public class DecimalDataField : GenericDataField<decimal>
    {
        public DecimalDataField(IDataFieldOwner owner) : base(owner) { }
        /// <summary>
        /// The m suffix makes the default a decimal literal rather than a double.
        /// </summary>
        protected override decimal DefaultValue { get { return 0m; } }
        protected override void SerializeValue(SerializationWriter writer, decimal value) { writer.WriteDecimal(value); }
        protected override decimal DeserializeValue(SerializationReader reader) { return reader.ReadDecimal(); }
    }

    public class DoubleDataField : GenericDataField<double>
    {
        public DoubleDataField(IDataFieldOwner owner) : base(owner) { }
        protected override double DefaultValue { get { return 0d; } }
        protected override void SerializeValue(SerializationWriter writer, double value) { writer.WriteDouble(value); }
        protected override double DeserializeValue(SerializationReader reader) { return reader.ReadDouble(); }
    }

    /// <summary>
    /// Like every class above, adding a field type means choosing a default and one matching write
    /// and read pair.
    /// </summary>
    public class BooleanDataField : GenericDataField<bool>
    {
        public BooleanDataField(IDataFieldOwner owner) : base(owner) { }
        protected override bool DefaultValue { get { return false; } }
        protected override void SerializeValue(SerializationWriter writer, bool value) { writer.WriteBoolean(value); }
        protected override bool DeserializeValue(SerializationReader reader) { return reader.ReadBoolean(); }
    }
}
