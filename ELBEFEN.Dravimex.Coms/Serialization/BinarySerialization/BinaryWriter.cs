/*
 * Encodes values into a binary stream through an inner System.IO.BinaryWriter, writing each value
 * as soon as it is given. Strings, types and serializable objects each have their own intern table
 * for the writer's lifetime, so a repeated value costs only its id. For that reason a reader must
 * see every write from the start, in order. WriteObject prefixes each value with a kind byte, and
 * WriteArray writes an element code; a reader has to map both back. No name argument is ever
 * written, so fields must be read in the order they were written.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Xml;
using System.Globalization;
using System.Runtime.CompilerServices;
using ELBEFEN.Dravimex.DataObjects;

namespace ELBEFEN.Dravimex.Coms.Serialization.BinarySerialization
{
    /// <summary>
    /// Writes what <see cref="BinaryReader" /> reads. The header is written at once by the
    /// constructor, and every value goes straight to the stream (no buffering), because both ends
    /// of a connection write before they read.
    /// </summary>
    public class BinaryWriter : SerializationWriter
    {
        private Stream _data;
        /// <summary>
        /// The helper adds the variable-length integer form on top of the standard writer.
        /// </summary>
        private BinaryWriterHelper _writer;

        /// <summary>
        /// Objects are matched by reference, not by Equals. Two equal but distinct objects are each
        /// written in full, while the same instance written twice becomes an id the second time.
        /// </summary>
        private Dictionary<ISerializableEx, int> _objectTable =
            new Dictionary<ISerializableEx, int>(new ReferenceComparer());
        /// <summary>
        /// Ordinal comparison gives strings that differ only in case their own ids.
        /// </summary>
        private Dictionary<string, int> _stringTable = new Dictionary<string, int>(StringComparer.Ordinal);
        private Dictionary<Type, int> _typeTable = new Dictionary<Type, int>();

        public BinaryWriter(Stream output)
        {
            _data = output;
            _writer = new BinaryWriterHelper(output);

            // The version as a 7-bit integer, then a boolean that is always false here; both
            // precede every value.
            WritePositiveInteger((int) SerializationInterfaceVersions.Version2);
            WriteBoolean(false);
        }

        public override SerializationTypes SerializationType
        {
            get { return SerializationTypes.Binary; }
        }

        public Stream BaseStream
        {
            get { return _data; }
        }

        public override object GetContent()
        {
            return _data;
        }

        /// <summary>
        /// Context names are dropped like every other name, because the binary form relies on order
        /// alone.
        /// </summary>
        public override void EnterContext(string name)
        {
        }

        public override void ExitContext()
        {
        }

        // Id 0 is null, 1 an inline string, 2 and up a string-table entry (inline the first time).
        public override void WriteString(string name, string value)
        {
            if (value == null)
            {
                _writer.WritePositiveInteger(0);
                return;
            }

            int id;
            if (_stringTable.TryGetValue(value, out id))
            {
                _writer.WritePositiveInteger(id);
                return;
            }

            // Example: writing "x", "y", "x" emits 2 then "x", 3 then "y", and then just 2.
            id = _stringTable.Count + 2;
            _stringTable.Add(value, id);
            _writer.WritePositiveInteger(id);
            // A string is written with a length prefix in the writer's default UTF-8 encoding.
            _writer.Write(value);
        }

        public override void WriteByte(string name, byte value)
        {
            _writer.Write(value);
        }

        public override void WriteShort(string name, short value)
        {
            _writer.Write(value);
        }

        public override void WriteInteger(string name, int value)
        {
            // A fixed 4 bytes, little-endian, so negative values cost no more than positive ones.
            _writer.Write(value);
        }

        public override void WritePositiveInteger(string name, int value)
        {
            // A 7-bit variable length: 0 to 127 take one byte, and 300 becomes 0xAC 0x02. A
            // negative value takes five bytes.
            _writer.WritePositiveInteger(value);
        }

        public override void WriteLong(string name, long value)
        {
            _writer.Write(value);
        }

        public override void WritePositiveLong(string name, long value)
        {
            // Despite the name, this writes a fixed 8 bytes rather than a variable length.
            _writer.Write(value);
        }

        public override void WriteUInt64(UInt64 value)
        {
            _writer.Write(value);
        }

        public override void WriteDecimal(string name, decimal value)
        {
            // Decimals travel as invariant-culture text, so the scale is kept: 1.50m is written as
            // "1.50". This text bypasses the string table.
            _writer.Write(value.ToString(CultureInfo.InvariantCulture));
        }

        public override void WriteDouble(string name, double value)
        {
            _writer.Write(value);
        }

        public override void WriteBoolean(string name, bool value)
        {
            _writer.Write(value);
        }

        public override void WriteDateTime(string name, DateTime value)
        {
            // Only the ticks are written, so DateTime.Kind is lost.
            WritePositiveLong(value.Ticks);
        }

        public override void WriteUID(UID uid)
        {
            // A flag byte comes first, and the IDSize raw bytes follow only when the UID is not
            // empty, so an empty UID costs one byte.
            _writer.Write(!uid.IsEmpty);
            if (!uid.IsEmpty)
            {
                _writer.Write(uid.RawValue, 0, UID.IDSize);
            }
        }

        public override void WriteEnumValue(string name, object value)
        {
            // The enum's ToString text goes through the string table. A combined flags value
            // writes "A, B", and a value with no name writes its number as text.
            WriteString(value.ToString());
        }

        // Id 0 is null; a type's first id is followed by its assembly-qualified name.
        public override void WriteSystemType(string name, Type type)
        {
            if (type == null)
            {
                _writer.WritePositiveInteger(0);
                return;
            }

            int id;
            if (_typeTable.TryGetValue(type, out id))
            {
                _writer.WritePositiveInteger(id);
                return;
            }

            // Type ids start at 1, so the first type gets 1 and its name, and a later write of the
            // same type writes only 1.
            id = _typeTable.Count + 1;
            _typeTable.Add(type, id);
            _writer.WritePositiveInteger(id);
            _writer.Write(type.AssemblyQualifiedName);
        }

        /// <summary>
        /// One state byte comes first: 0 for null, 1 for DBNull, 2 for NotSet, or 3 when a value
        /// follows encoded by fldType. The cast must match the value's runtime type or it throws;
        /// an unlisted field type throws after the 3 is already written.
        /// </summary>
        public override void WriteDataValue(string name, int fldType, object value)
        {
            if (value == null)
            {
                _writer.Write((byte) 0);
                return;
            }
            if (value is DBNull)
            {
                _writer.Write((byte) 1);
                return;
            }
            // This is a reference comparison with the single NotSet instance.
            if (value == SpecialValues.NotSet)
            {
                _writer.Write((byte) 2);
                return;
            }

            _writer.Write((byte) 3);
            switch ((SerializationDataFieldType) fldType)
            {
                case SerializationDataFieldType.Boolean:
                    WriteBoolean((bool) value);
                    return;
                case SerializationDataFieldType.Date:
                case SerializationDataFieldType.DateTime:
                case SerializationDataFieldType.Time:
                    WriteDateTime((DateTime) value);
                    return;
                case SerializationDataFieldType.Decimal:
                    WriteDecimal((decimal) value);
                    return;
                case SerializationDataFieldType.Double:
                    WriteDouble((double) value);
                    return;
                case SerializationDataFieldType.Integer:
                case SerializationDataFieldType.SequenceNumber:
                    WriteInteger((int) value);
                    return;
                case SerializationDataFieldType.Long:
                    WriteLong((long) value);
                    return;
                case SerializationDataFieldType.String:
                    WriteString((string) value);
                    return;
                case SerializationDataFieldType.UID:
                    WriteUID((UID) value);
                    return;
            }

            throw new InvalidOperationException();
        }

        /// <summary>
        /// A kind byte comes first, then the payload. For an unsupported type the method returns
        /// false before writing anything, including an array whose element type has no code.
        /// </summary>
        public override bool TryWriteObject(string name, object value)
        {
            if (value == null)
            {
                _writer.Write((byte) 0);
            }
            else if (value is DBNull)
            {
                _writer.Write((byte) 9);
            }
            else if (value == SpecialValues.NotSet)
            {
                _writer.Write((byte) 10);
            }
            else if (value is string)
            {
                _writer.Write((byte) 1);
                WriteString((string) value);
            }
            else if (value is DateTime)
            {
                _writer.Write((byte) 7);
                WriteDateTime((DateTime) value);
            }
            else if (value is short)
            {
                _writer.Write((byte) 8);
                WriteShort((short) value);
            }
            else if (value is int)
            {
                _writer.Write((byte) 2);
                WriteInteger((int) value);
            }
            else if (value is long)
            {
                _writer.Write((byte) 3);
                WriteLong((long) value);
            }
            else if (value is decimal)
            {
                _writer.Write((byte) 4);
                WriteDecimal((decimal) value);
            }
            else if (value is double)
            {
                _writer.Write((byte) 5);
                WriteDouble((double) value);
            }
            else if (value is bool)
            {
                _writer.Write((byte) 6);
                WriteBoolean((bool) value);
            }
            else if (value is ISerializableEx)
            {
                // The type is written before the object id, so even a repeated object costs its
                // type id, and the reader knows which class to create.
                _writer.Write((byte) 50);
                WriteSystemType(value.GetType());
                WriteSerializableObject((ISerializableEx) value);
            }
            else if (value is UID)
            {
                _writer.Write((byte) 18);
                WriteUID((UID) value);
            }
            else if (value is Array)
            {
                if (GetArrayElementCode(value.GetType().GetElementType()) == 0)
                {
                    return false;
                }
                _writer.Write((byte) 14);
                WriteArray((Array) value);
            }
            else if (value is Type)
            {
                _writer.Write((byte) 15);
                WriteSystemType((Type) value);
            }
            else if (value is Enum)
            {
                // The enum's type comes first, so the reader can parse the name that follows.
                _writer.Write((byte) 17);
                WriteSystemType(value.GetType());
                WriteEnumValue(value);
            }
            else if (value is Guid)
            {
                _writer.Write((byte) 19);
                // A Guid is written as 16 raw bytes with no length prefix.
                _writer.Write(((Guid) value).ToByteArray());
            }
            else
            {
                return false;
            }

            return true;
        }

        public override void WriteByteArray(string name, byte[] value, int length)
        {
            if (value == null)
            {
                _writer.Write((byte) 0);
                return;
            }

            // Layout: marker 1, a 7-bit length, then the first length bytes; a length longer than
            // the array makes the underlying Write throw.
            _writer.Write((byte) 1);
            WritePositiveInteger(length);
            _writer.Write(value, 0, length);
        }

        public override void WriteByteArrayWithoutLength(byte[] value)
        {
            // No marker and no length, so the reader must already know the size.
            _writer.Write(value);
        }

        internal override void WriteBytes(byte[] buffer, int offset, int length)
        {
            _writer.Write(buffer, offset, length);
        }

        // The element codes BinaryReader.ReadArray knows; 0 for an element type it can't read.
        private static byte GetArrayElementCode(Type elementType)
        {
            // Primitive element types must match exactly; the interface, Array and Type checks
            // also accept subtypes, so an array of arrays gets 14.
            if (elementType == typeof(object)) return 11;
            if (elementType == typeof(string)) return 1;
            if (elementType == typeof(DateTime)) return 7;
            if (elementType == typeof(byte)) return 16;
            if (elementType == typeof(short)) return 8;
            if (elementType == typeof(int)) return 2;
            if (elementType == typeof(long)) return 3;
            if (elementType == typeof(decimal)) return 4;
            if (elementType == typeof(double)) return 5;
            if (elementType == typeof(bool)) return 6;
            if (typeof(ISerializableEx).IsAssignableFrom(elementType)) return 50;
            if (elementType == typeof(UID)) return 18;
            if (typeof(Array).IsAssignableFrom(elementType)) return 14;
            if (typeof(Type).IsAssignableFrom(elementType)) return 15;
            if (elementType.IsEnum) return 17;
            return 0;
        }

        public override void WriteArray(string name, Array array, int length)
        {
            if (array == null)
            {
                _writer.Write((byte) 0);
                return;
            }

            // The code comes from the array's declared element type. An object[] holding ints uses
            // 11, not 2, so every element carries its own kind byte.
            Type elementType = array.GetType().GetElementType();
            byte elementCode = GetArrayElementCode(elementType);
            if (elementCode == 0)
            {
                throw new ApplicationException("Type is not serializable: " + array.GetType().FullName);
            }

            _writer.Write((byte) 1);
            // Example: int[]{5, 6} with length 2 writes 1, 2, 2, then two 4-byte ints. A length
            // beyond the array makes GetValue throw.
            WritePositiveInteger(length);
            _writer.Write(elementCode);

            switch (elementCode)
            {
                case 16:
                    // Byte arrays go out as one raw block, with no element loop.
                    _writer.Write((byte[]) array, 0, length);
                    return;
                case 50:
                    // The element type is written once; each element then carries its own type,
                    // because elements may be subclasses.
                    WriteSystemType(elementType);
                    for (int i = 0; i < length; i++)
                    {
                        WriteSerializableAbstractObject((ISerializableEx) array.GetValue(i));
                    }
                    return;
                case 17:
                    WriteSystemType(elementType);
                    // For an enum array, the type is written once, and the loop below writes only
                    // each element's name.
                    break;
            }

            for (int i = 0; i < length; i++)
            {
                object value = array.GetValue(i);
                switch (elementCode)
                {
                    case 11: WriteObject(value); break;
                    case 1: WriteString((string) value); break;
                    case 7: WriteDateTime((DateTime) value); break;
                    case 8: WriteShort((short) value); break;
                    case 2: WriteInteger((int) value); break;
                    case 3: WriteLong((long) value); break;
                    case 4: WriteDecimal((decimal) value); break;
                    case 5: WriteDouble((double) value); break;
                    case 6: WriteBoolean((bool) value); break;
                    case 18: WriteUID((UID) value); break;
                    case 14: WriteArray((Array) value); break;
                    case 15: WriteSystemType((Type) value); break;
                    case 17: WriteEnumValue(value); break;
                }
            }
        }

        // Id 0 is null; an object already written is sent as its id alone.
        private bool WriteObjectId(ISerializableEx value)
        {
            // This returns true only on an object's first write, and that tells the caller to
            // write the body as well.
            if (value == null)
            {
                _writer.WritePositiveInteger(0);
                return false;
            }

            int id;
            if (_objectTable.TryGetValue(value, out id))
            {
                _writer.WritePositiveInteger(id);
                return false;
            }

            // The object is registered before its body is serialized, so a reference back to
            // itself inside Serialize is written as this id instead of recursing forever.
            id = _objectTable.Count + 1;
            _objectTable.Add(value, id);
            _writer.WritePositiveInteger(id);
            return true;
        }

        public override void WriteSerializableObject(string name, ISerializableEx value, object state)
        {
            if (WriteObjectId(value))
            {
                value.Serialize(this, state);
            }
        }

        public override void WriteSerializableAbstractObject(string name, ISerializableEx value)
        {
            if (WriteObjectId(value))
            {
                // The type is written only with the first occurrence; a repeat is the id alone.
                WriteSystemType(value.GetType());
                value.Serialize(this, null);
            }
        }

        public override void WriteXmlElement(string name, XmlElement element)
        {
            WriteString(element.Prefix);
            WriteString(element.LocalName);
            WriteString(element.NamespaceURI);

            // Layout: prefix, local name and namespace, then the attribute count and each
            // attribute, then the count of child elements.
            WritePositiveInteger(element.Attributes.Count);
            foreach (XmlAttribute attribute in element.Attributes)
            {
                WriteXmlAttribute(null, attribute);
            }

            List<XmlElement> children = new List<XmlElement>();
            foreach (XmlNode node in element.ChildNodes)
            {
                if (node is XmlElement)
                {
                    children.Add((XmlElement) node);
                }
            }

            WritePositiveInteger(children.Count);
            if (children.Count == 0)
            {
                // Text is written only when there are no child elements, so text mixed in with
                // child elements is not written. An empty element writes null, while <a></a>
                // writes "", which keeps the two distinguishable.
                WriteString(element.IsEmpty ? null : element.InnerText);
            }
            else
            {
                foreach (XmlElement child in children)
                {
                    WriteXmlElement(null, child);
                }
            }
        }

        public override void BeginListContext(string itemName, int itemCount)
        {
            // This is the only list call that writes anything: the item count up front tells the
            // reader how many items follow.
            WritePositiveInteger(itemCount);
        }

        public override void EndListContext()
        {
        }

        public override void BeginListItemContext()
        {
        }

        public override void EndListItemContext()
        {
        }

        private class BinaryWriterHelper : System.IO.BinaryWriter
        {
            public BinaryWriterHelper(Stream output)
                : base(output)
            {
            }

            public void WritePositiveInteger(int value)
            {
                // The subclass gives the outer writer access to Write7BitEncodedInt on the shared
                // stream.
                Write7BitEncodedInt(value);
            }
        }

        private class ReferenceComparer : IEqualityComparer<ISerializableEx>
        {
            public bool Equals(ISerializableEx x, ISerializableEx y)
            {
                return ReferenceEquals(x, y);
            }

            public int GetHashCode(ISerializableEx obj)
            {
                // RuntimeHelpers.GetHashCode ignores any overridden GetHashCode, so the hash
                // agrees with the reference test in Equals.
                return RuntimeHelpers.GetHashCode(obj);
            }
        }
    }
}
