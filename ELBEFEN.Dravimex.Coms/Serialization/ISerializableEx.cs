/*
 * Contracts for binary serialization. An ISerializableEx object writes itself through a
 * SerializationWriter and reads itself back through a SerializationReader, with each call carrying
 * a caller-chosen state object. The reader and writer interfaces mostly pair up method for method,
 * covering primitives, enums, nested objects, byte and bit arrays and list scopes. The reader adds
 * hooks for cached objects, and ISerializerProgressHandler receives progress counts.
 */
using System;
using ELBEFEN.Dravimex.Coms.Serialization.BinarySerialization;

namespace ELBEFEN.Dravimex.Coms.Serialization
{
    public interface ISerializableEx
    {
        void Serialize(SerializationWriter writer, object state);
        void Deserialize(SerializationReader reader, object state);
    }

    public interface ISerializationReader
    {
        string ReadString();
        short ReadShort();
        int ReadInteger();
        int ReadPositiveInteger();
        long ReadLong();
        long ReadPositiveLong();
        decimal ReadDecimal();
        double ReadDouble();
        byte ReadByte();
        bool ReadBoolean();

        DateTime ReadDateTime();
        object ReadDataValue(int fldType);
        object ReadObject();
        object ReadEnumValue(Type enumType);
        T ReadEnumValue<T>();
        object ReadEnumInteger(Type enumType);
        T ReadEnumInteger<T>();
        /// <summary>
        /// Each object reader has an overload that takes a state object, like
        /// ISerializableEx.Deserialize.
        /// </summary>
        T ReadSerializableObject<T>();
        T ReadSerializableObject<T>(object state);
        T ReadSerializableAbstractObject<T>();
        T ReadSerializableAbstractObject<T>(object state);
        /// <summary>
        /// count is passed by ref, so the reader can both take a value in and hand the list's item
        /// count back.
        /// </summary>
        void BeginListContext(ref int count);
        void EndListContext();
        void BeginListItemContext();
        void EndListItemContext();
        /// <summary>
        /// value is passed by ref, so a cached instance can be returned through it alongside the
        /// bool result.
        /// </summary>
        bool IsSerializableObjectCached<T>(ref T value);
        void SetSerializableObject(object value);
        bool[] ReadBitArray();
        byte[] ReadByteArray();

    }

    public interface ISerializationWriter
    {
        void WriteString(string value);
        void WriteByte(byte value);
        void WriteShort(short value);
        void WriteInteger(int value);
        void WritePositiveInteger(int value);
        void WriteLong(long value);
        void WritePositiveLong(long value);
        void WriteDecimal(decimal value);
        void WriteDouble(double value);
        void WriteBoolean(bool value);
        void WriteDateTime(DateTime value);
        void WriteDataValue(int fldType, object value);
        void WriteObject(object value);
        void WriteEnumValue(object value);
        void WriteEnumInteger(object value);
        void WriteSerializableObject(object value);
        void WriteSerializableAbstractObject(object value);
        /// <summary>
        /// Here the count goes in by value, while the reader's BeginListContext takes it by ref.
        /// </summary>
        void BeginListContext(int count);
        void EndListContext();
        void BeginListItemContext();
        void EndListItemContext();
        /// <summary>
        /// Takes exactly two booleans, while ReadBitArray returns an array.
        /// </summary>
        void WriteBitArray(bool value1, bool value2);
        void WriteByteArray(byte[] value);
        void WriteByteArray(byte[] value, int length);

    }

    public interface ISerializerProgressHandler
    {
        /// <summary>
        /// Receives the current position against a maximum.
        /// </summary>
        void UpdateProgress(int current, int maximum);
    }
}
