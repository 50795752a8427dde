/*
 * Reads values back from a positional binary stream: every field is taken in the order it was
 * written, so the name and default arguments the reader methods receive are ignored. The
 * constructor consumes a header, a version number and then a boolean, before anything else, and
 * all primitive reads go through one BinaryReaderHelper on the same stream. Serializable objects,
 * strings and types are written in full once and afterwards referred to by a numeric id. Three
 * tables map those ids back to values already read: objects here, strings and types in Impl2. An
 * object is registered before its content is read, so later references to its id, including ones
 * nested inside that content, yield the same instance.
 */
using System;
using System.IO;
using System.Xml;
using ELBEFEN.Dravimex.DataObjects;
using System.Globalization;
using System.Runtime.Serialization;

namespace ELBEFEN.Dravimex.Coms.Serialization.BinarySerialization
{
    public class BinaryReader : SerializationReader
    {
        /// <summary>
        /// The underlying stream, kept for BaseStream and for the asynchronous buffer reads, which
        /// go straight to it rather than through _reader.
        /// </summary>
        private Stream _data;
        /// <summary>
        /// Wraps _data; every primitive read in this class and in Impl2 advances the stream through
        /// this helper.
        /// </summary>
        private BinaryReaderHelper _reader;

        private SerializationInterfaceVersions _version;
        /// <summary>
        /// Format-specific reader for strings, byte arrays, type names and serializable arrays; it
        /// also owns the string and type id tables.
        /// </summary>
        private IBinaryReaderImplementation _impl;

        /// <summary>
        /// Upper bound on element counts accepted by ReadArray: 1024 * 1024 * 250 = 262,144,000.
        /// </summary>
        public const int MaxArrayLength = 1024 * 1024 * 250;

        /// <summary>
        /// Throws before any allocation when a count read from the stream exceeds MaxArrayLength,
        /// so a corrupt count fails at once instead of creating a huge array; a count exactly equal
        /// to the limit passes.
        /// </summary>
        internal static void CheckArrayLength(int length)
        {
            if (length > MaxArrayLength)
            {
                throw new InvalidOperationException("Array length is too large for serialization stream.");
            }
        }
        
        /// <summary>
        /// Wraps the buffer in a MemoryStream; the header is read immediately, so the buffer must
        /// start with it.
        /// </summary>
        public BinaryReader(byte[] buffer)
            : this(new MemoryStream(buffer))
        {
        }

        /// <summary>
        /// Slot in _objectTable; a null slot means that id has not been read yet.
        /// </summary>
        private class ObjectWrapper
        {
            public ISerializableEx Value;

            public ObjectWrapper(ISerializableEx value)
            {
                Value = value;
            }
        }

        /// <summary>
        /// Indexed by object id; id 0 stands for null and is never stored. Starts with 16 slots and
        /// grows on demand.
        /// </summary>
        private ObjectWrapper[] _objectTable;
        /// <summary>
        /// Id remembered by IsSerializableObjectCached for the next SetSerializableObject call; -1
        /// means no id is pending.
        /// </summary>
        private int _nextSerializableObjectId = -1;

        /// <summary>
        /// The helper must exist before the version is read, because reads go through it. Reading
        /// the version, creating the implementation and then reading the boolean follows the header
        /// layout; the boolean is consumed only to move past it.
        /// </summary>
        public BinaryReader(Stream input)
        {
            _data = input;

            _reader = new BinaryReaderHelper(input);
            _version = (SerializationInterfaceVersions)ReadPositiveInteger();

            _impl = CreateImplementation();

            bool dummy = ReadBoolean();

            _objectTable = new ObjectWrapper[16];
        }

        public override SerializationTypes SerializationType
        {
            get { return SerializationTypes.Binary; }
        }

        /// <summary>
        /// Reads through Impl2's string table, so a repeated string costs only its id.
        /// </summary>
        public override string ReadString(string name, string defaultValue)
        {
            return _impl.ReadString();
        }

        /// <summary>
        /// Starts an asynchronous read directly on the underlying stream, outside the
        /// BinaryReaderHelper; EndReadBuffer completes it and returns the count of bytes read.
        /// </summary>
        internal IAsyncResult BeginReadBuffer(
            byte[] buffer, int offset, int count, AsyncCallback callback, object state)
        {
            return _data.BeginRead(buffer, offset, count, callback, state);
        }

        internal int EndReadBuffer(IAsyncResult asyncResult)
        {
            return _data.EndRead(asyncResult);
        }

        internal int BeginReadBuffer(IAsyncResult asyncResult)
        {
            return _data.EndRead(asyncResult);
        }

        public override byte ReadByte(string name, byte defaultValue)
        {
            return _reader.ReadByte();
        }

        public override short ReadShort(string name, short defaultValue)
        {
            return _reader.ReadInt16();
        }

        /// <summary>
        /// Reads a fixed four-byte little-endian value, unlike ReadPositiveInteger, which uses the
        /// variable-length form.
        /// </summary>
        public override int ReadInteger(string name, int defaultValue)
        {
            return _reader.ReadInt32();
        }

        /// <summary>
        /// Variable-length 7-bit form; see BinaryReaderHelper.ReadPositiveInteger.
        /// </summary>
        public override int ReadPositiveInteger(string name, int defaultValue)
        {
            return _reader.ReadPositiveInteger();
        }

        public override long ReadLong(string name, long defaultValue)
        {
            return _reader.ReadInt64();
        }

        /// <summary>
        /// The helper reads a fixed eight-byte Int64 here, not a variable-length value.
        /// </summary>
        public override long ReadPositiveLong(string name, long defaultValue)
        {
            return _reader.ReadPositiveLong();
        }

        public override UInt64 ReadUInt64()
        {
            return _reader.ReadUInt64();
        }

        /// <summary>
        /// Decimals are stored as text and parsed with the invariant culture, so '.' is the
        /// separator whatever the current culture. The text is read as a raw length-prefixed
        /// string, not through the string table that ReadString uses. Malformed text makes
        /// decimal.Parse throw FormatException.
        /// </summary>
        public override decimal ReadDecimal(string name, decimal defaultValue)
        {
            return decimal.Parse(_reader.ReadString(),
                CultureInfo.InvariantCulture);
        }

        public override double ReadDouble(string name, double defaultValue)
        {
            return _reader.ReadDouble();
        }

        public override bool ReadBoolean(string name, bool defaultValue)
        {
            return _reader.ReadBoolean();
        }

        /// <summary>
        /// The value is a tick count. The resulting DateTime has DateTimeKind.Unspecified, and
        /// ticks outside DateTime's range make the constructor throw ArgumentOutOfRangeException.
        /// </summary>
        public override DateTime ReadDateTime(string name, DateTime defaultValue)
        {
            long ticks = ReadPositiveLong();
            return new DateTime(ticks);
        }

        /// <summary>
        /// A leading boolean marks presence: false yields UID.Empty with nothing more read, while
        /// true is followed by exactly 16 bytes.
        /// </summary>
        public override UID ReadUID()
        {
            bool isNotEmpty = _reader.ReadBoolean();
            if (isNotEmpty)
            {
                return UID.Create(_reader.ReadBytes(16));
            }
            return UID.Empty;
        }

        /// <summary>
        /// The enum is stored by member name and parsed ignoring case; a name the enum does not
        /// define makes Enum.Parse throw ArgumentException.
        /// </summary>
        public override object ReadEnumValue(string name, Type enumType, object defaultValue)
        {
            string value = ReadString();
            return Enum.Parse(enumType, value, true);
        }

        /// <summary>
        /// Stored as a four-byte integer and converted with Enum.ToObject, which also accepts
        /// values that match no named member.
        /// </summary>
        public override object ReadEnumInteger(string name, Type enumType, object defaultValue)
        {
            return Enum.ToObject(enumType, ReadInteger(null, 0));
        }

        /// <summary>
        /// One marker byte decides the shape: 0 is null, 1 is DBNull.Value, 2 is
        /// SpecialValues.NotSet, and 3 is a value whose encoding comes from fldType, not from the
        /// stream. For example, marker 3 with fldType Integer reads a four-byte int, while with
        /// Date, DateTime or Time it reads an eight-byte tick count.
        /// </summary>
        public override object ReadDataValue(string name, int fldType, object defaultValue)
        {
            byte kind = _reader.ReadByte();

            switch (kind)
            {
                case 0:
                    return null;
                case 1:
                    return DBNull.Value;
                case 2:
                    return SpecialValues.NotSet;
                case 3:
                    switch ((SerializationDataFieldType) fldType)
                    {
                        case SerializationDataFieldType.Boolean:
                            return ReadBoolean();
                        case SerializationDataFieldType.Date:
                        case SerializationDataFieldType.DateTime:
                        case SerializationDataFieldType.Time:
                            return ReadDateTime();
                        case SerializationDataFieldType.Decimal:
                            return ReadDecimal();
                        case SerializationDataFieldType.Double:
                            return ReadDouble();
                        case SerializationDataFieldType.Integer:
                        case SerializationDataFieldType.SequenceNumber:
                            return ReadInteger();
                        case SerializationDataFieldType.Long:
                            return ReadLong();
                        case SerializationDataFieldType.String:
                            return ReadString();
                        case SerializationDataFieldType.UID:
                            return ReadUID();
                    }
                    break;
            }

            // Reached for any other marker, or for marker 3 with a field type the inner switch
            // does not list.
            throw new InvalidOperationException();
        }

        /// <summary>
        /// Unlike ReadDataValue, the stream itself carries the type: a tag byte picks the reader.
        /// The tag numbers differ from ReadDataValue's markers (DBNull is 9 and NotSet is 10 here)
        /// and are reused as element tags in ReadArray.
        /// </summary>
        public override object ReadObject(string name, object defaultValue)
        {
            byte kind = _reader.ReadByte();

            switch (kind)
            {
                case 0:
                    return null;
                case 9:
                    return DBNull.Value;
                case 10:
                    return SpecialValues.NotSet;
                case 1:
                    return ReadString();
                case 7:
                    return ReadDateTime();
                case 8:
                    return ReadShort();
                case 2:
                    return ReadInteger();
                case 3:
                    return ReadLong();
                case 4:
                    return ReadDecimal();
                case 5:
                    return ReadDouble();
                case 6:
                    return ReadBoolean();
                case 50:
                    // The concrete type is read before the object, because the argument is
                    // evaluated before the call.
                    return ReadSerializableObject(ReadSystemType());
                case 18:
                    return ReadUID();
                case 14:
                    return ReadArray();
                case 15:
                    return ReadSystemType();
                case 17:
                    return ReadEnumValue(ReadSystemType());
                case 19:
                    // The raw 16 bytes go to the Guid constructor in the byte order that
                    // constructor expects.
                    return new Guid(ReadBytes(16));
                default:
                    throw new ApplicationException("Unknown object type: " + kind);
            }
        }

        public bool IsSerializableObjectCached<T>(ref T @object)
            where T : ISerializableEx
        {
            return IsSerializableObjectCached<T>(null, ref @object);
        }

        public override bool IsSerializableObjectCached<T>(string name, ref T @object)
        {
            int id = _reader.ReadPositiveInteger();
            if (id == 0)
            {
                @object = default(T);
                return true;
            }

            EnsureObjectTableCapacity(id);

            ObjectWrapper wrapper = _objectTable[id];
            if (wrapper != null)
            {
                // Throws InvalidCastException if this id was first read as a type that T does not
                // accept.
                @object = (T) wrapper.Value;
                return true;
            }

            _nextSerializableObjectId = id;

            return false;
        }

        /// <summary>
        /// Second half of the two-step read: it takes the pending id and resets it to -1 at once,
        /// so a repeated call without a new IsSerializableObjectCached throws. It then registers
        /// the instance and reads its content into it.
        /// </summary>
        public override void SetSerializableObject(ISerializableEx @object, object state)
        {
            if (_nextSerializableObjectId == -1)
            {
                throw new ApplicationException("Method 'IsSerializableObjectCached' must be called first.");
            }

            int id = _nextSerializableObjectId;

            _nextSerializableObjectId = -1;

            if (id == 0)
            {
                throw new ApplicationException("The deserialized object is null and cannot be manually instantiated.");
            }

            // Registered before Deserialize, so references back to this id inside the object's own
            // content resolve to this instance.
            _objectTable[id] = new ObjectWrapper(@object);

            Deserialize(ref @object, state);
        }

        /// <summary>
        /// Grows the table by half again until the id fits. For example, with capacity 16 and id 30
        /// the capacity goes 16 → 24 → 36. Array.Resize keeps the existing entries.
        /// </summary>
        private void EnsureObjectTableCapacity(int id)
        {
            int capacity = _objectTable.Length;
            while (id >= capacity)
            {
                capacity = (int) (capacity * 1.5m);
                Array.Resize(ref _objectTable, capacity);
            }
        }

        /// <summary>
        /// No type name is read; T is used as the concrete type. The returned instance is only
        /// allocated and registered, or taken from the table; its content is not read here.
        /// </summary>
        public override T StartDeserialization<T>()
        {
            bool dummy;
            return (T) StartDeserialization(typeof(T), false, out dummy);
        }

        /// <summary>
        /// Resolves an id to an instance: 0 yields null, a known id the cached instance, and a new
        /// id a freshly allocated one. objectDeserialized is false only in the new case, which
        /// tells the caller it must still read the content. With readSystemType set and a concrete
        /// type expected, only the type name is read and compared, and the type is looked up only
        /// when the name differs. For an abstract or null expected type, the full type is always
        /// read.
        /// </summary>
        private ISerializableEx StartDeserialization(Type type, bool readSystemType, out bool objectDeserialized)
        {
            int id = _reader.ReadPositiveInteger();
            if (id == 0)
            {
                objectDeserialized = true;
                return null;
            }

            EnsureObjectTableCapacity(id);

            ObjectWrapper wrapper = _objectTable[id];
            if (wrapper == null)
            {
                objectDeserialized = false;

                Type expectedType = type;

                if (readSystemType)
                {
                    if (type != null && !type.IsAbstract)
                    {
                        string actualTypeName = _impl.ReadSystemTypeNameOnly();
                        if (!string.Equals(type.FullName, GetFullTypeName(actualTypeName),
                                           StringComparison.OrdinalIgnoreCase))
                        {
                            // It's a subclass (for example an override for a non-abstract base class)
                            // Must read the full type name and replace the instance.
                            type = GetTypeFromName(actualTypeName);
                        }
                    }
                    else
                    {
                        type = ReadSystemType();
                    }
                }

                // Rejects a missing type, a type that does not implement ISerializableEx, or one
                // not assignable to the expected type. With a null expected type, any
                // ISerializableEx implementation named by the stream is accepted.
                if (type == null
                    || !typeof(ISerializableEx).IsAssignableFrom(type)
                    || (expectedType != null && !expectedType.IsAssignableFrom(type)))
                {
                    throw new SerializationException("Type cannot be deserialized from the stream: " +
                                                     (type == null ? "(null)" : type.FullName));
                }

                // GetUninitializedObject runs no constructor and leaves every field at its
                // default, so Deserialize must set whatever the object needs.
                wrapper = new ObjectWrapper((ISerializableEx) FormatterServices.GetUninitializedObject(type));

                // Stored before the caller reads the content, so back-references within that
                // content find this instance.
                _objectTable[id] = wrapper;
            }
            else
            {
                objectDeserialized = true;
            }

            return wrapper.Value;
        }

        public override ISerializableEx ReadSerializableObject(string name, Type type, object state)
        {
            return ReadSerializableObject(name, type, state, false);
        }

        public override ISerializableEx ReadSerializableAbstractObject(Type expectedType, object state)
        {
            return ReadSerializableObject(null, expectedType, state, true);
        }

        /// <summary>
        /// Reads the content only for a newly allocated object; null and previously seen ids return
        /// immediately, so a shared object is read once.
        /// </summary>
        public ISerializableEx ReadSerializableObject(string name, Type type, object state, bool readSystemType)
        {
            bool objectDeserialized;
            ISerializableEx obj = StartDeserialization(type, readSystemType, out objectDeserialized);

            if (!objectDeserialized)
            {
                Deserialize(ref obj, state);
            }

            return obj;
        }

        public override void SetSerializableObject(string name, ref ISerializableEx @object, object state)
        {
            int id = _reader.ReadPositiveInteger();
            if (id == 0)
            {
                return;
            }

            EnsureObjectTableCapacity(id);

            _objectTable[id] = new ObjectWrapper(@object);

            Deserialize(ref @object, state);
        }

        private void Deserialize(ref ISerializableEx @object, object state)
        {
            @object.Deserialize(this, state);
        }

        public override Type ReadSystemType(string name)
        {
            return _impl.ReadSystemType();
        }

        public override byte[] ReadByteArray(string name)
        {
            return _impl.ReadByteArray();
        }

        /// <summary>
        /// No length prefix is read; the caller supplies the count, so writer and reader must agree
        /// on it.
        /// </summary>
        public override byte[] ReadByteArrayWithLength(int length)
        {
            return ReadBytes(length);
        }

        internal override byte[] ReadBytes(int count)
        {
            return _reader.ReadBytes(count);
        }

        /// <summary>
        /// Layout: a byte that is 0 for a null array; otherwise the element count (checked against
        /// MaxArrayLength), then an element tag that uses ReadObject's numbering plus 11 for object
        /// elements and 16 for raw bytes. For example, tag 2 with count 3 reads three four-byte
        /// ints into an int[3].
        /// </summary>
        public override Array ReadArray(string name)
        {
            byte objectType = _reader.ReadByte();

            if (objectType == 0)
            {
                return null;
            }

            int length = ReadPositiveInteger();
            CheckArrayLength(length);

            Array array = null;

            switch (objectType = _reader.ReadByte())
            {
                case 11:
                    array = Array.CreateInstance(typeof(object), length);
                    for (int i = 0; i < length; i++)
                    {
                        array.SetValue(ReadObject(), i);
                    }
                    break;

                case 1:
                    array = Array.CreateInstance(typeof(string), length);
                    for (int i = 0; i < length; i++)
                    {
                        array.SetValue(ReadString(), i);
                    }
                    break;

                case 7:
                    array = Array.CreateInstance(typeof(DateTime), length);
                    for (int i = 0; i < length; i++)
                    {
                        array.SetValue(ReadDateTime(), i);
                    }
                    break;

                case 16:
                    // The bytes come as one block with no per-element framing.
                    array = _reader.ReadBytes(length);
                    break;

                case 8:
                    array = Array.CreateInstance(typeof(short), length);
                    for (int i = 0; i < length; i++)
                    {
                        array.SetValue(ReadShort(), i);
                    }
                    break;

                case 2:
                    array = Array.CreateInstance(typeof(int), length);
                    for (int i = 0; i < length; i++)
                    {
                        array.SetValue(ReadInteger(), i);
                    }
                    break;

                case 3:
                    array = Array.CreateInstance(typeof(long), length);
                    for (int i = 0; i < length; i++)
                    {
                        array.SetValue(ReadLong(), i);
                    }
                    break;

                case 4:
                    array = Array.CreateInstance(typeof(decimal), length);
                    for (int i = 0; i < length; i++)
                    {
                        array.SetValue(ReadDecimal(), i);
                    }
                    break;

                case 5:
                    array = Array.CreateInstance(typeof(double), length);
                    for (int i = 0; i < length; i++)
                    {
                        array.SetValue(ReadDouble(), i);
                    }
                    break;

                case 6:
                    array = Array.CreateInstance(typeof(bool), length);
                    for (int i = 0; i < length; i++)
                    {
                        array.SetValue(ReadBoolean(), i);
                    }
                    break;

                case 50:
                    // Returns directly: Impl2 reads the element type and builds an array of that
                    // type.
                    return _impl.ReadSerialializableArray(length);

                case 18:
                    array = Array.CreateInstance(typeof(UID), length);
                    for (int i = 0; i < length; i++)
                    {
                        array.SetValue(ReadUID(), i);
                    }
                    break;

                case 14:
                    array = Array.CreateInstance(typeof(Array), length);
                    for (int i = 0; i < length; i++)
                    {
                        // Each element is a complete nested array with its own null byte, count
                        // and tag.
                        array.SetValue(ReadArray(), i);
                    }
                    break;

                case 15:
                    array = Array.CreateInstance(typeof(Type), length);
                    for (int i = 0; i < length; i++)
                    {
                        array.SetValue(ReadSystemType(), i);
                    }
                    break;

                case 17:
                    // The enum type is read once, and each element is then read by member name.
                    Type type = ReadSystemType();
                    array = Array.CreateInstance(type, length);
                    for (int i = 0; i < length; i++)
                    {
                        array.SetValue(ReadEnumValue(type), i);
                    }
                    break;

                // These tags, and any tag not listed, leave array null, so null is returned after
                // the count has been consumed.
                case 9: // DBNull.Value
                case 10: // SpecialValues.NotSet
                case 12:
                case 13:
                    break;
            }

            return array;
        }

        /// <summary>
        /// XmlDocument allows only one root element, so the document must not already have one.
        /// </summary>
        internal void ReadXmlDocument(XmlDocument document)
        {
            document.AppendChild(ReadXmlElement(null, document));
        }

        /// <summary>
        /// Layout: prefix, local name and namespace URI as three strings, in CreateElement's
        /// parameter order; then an attribute count and that many attributes; then a child count.
        /// With no children, one text string follows, and null leaves the element empty. Otherwise
        /// only the children are read, recursively, so no element gets both text and child elements
        /// from the stream.
        /// </summary>
        public override XmlElement ReadXmlElement(string name, XmlDocument document)
        {
            XmlElement element = document.CreateElement(ReadString(), ReadString(), ReadString());

            int attrCount = ReadPositiveInteger();
            for (int i = 1; i <= attrCount; i++)
            {
                element.Attributes.Append(ReadXmlAttribute(null, document));
            }

            int childCount = ReadPositiveInteger();
            if (childCount == 0)
            {
                string text = ReadString();
                if (text != null)
                {
                    element.InnerText = text;
                }
            }
            else
            {
                for (int i = 1; i <= childCount; i++)
                {
                    element.AppendChild(ReadXmlElement(null, document));
                }
            }

            return element;
        }

        /// <summary>
        /// The binary format has no context markers, so entering always succeeds and exiting reads
        /// nothing.
        /// </summary>
        public override bool EnterContext(string name)
        {
            return true;
        }

        public override void ExitContext()
        {
        }

        /// <summary>
        /// Only the item count is stored for a list; the item context methods read nothing.
        /// </summary>
        public override void BeginListContext(string itemName, ref int itemCount)
        {
            itemCount = ReadPositiveInteger();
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

        public Stream BaseStream
        {
            get { return _data; }
        }

        /// <summary>
        /// Format-dependent operations, placed behind an interface so that the reader picks an
        /// implementation at construction.
        /// </summary>
        interface IBinaryReaderImplementation
        {
            string ReadString();
            byte[] ReadByteArray();
            Array ReadSerialializableArray(int length);
            Type ReadSystemType();
            string ReadSystemTypeNameOnly();
        }

        /// <summary>
        /// Returns Impl2 for every stream.
        /// </summary>
        private IBinaryReaderImplementation CreateImplementation()
        {
            return new Impl2(this);
        }

        /// <summary>
        /// Exposes the protected Read7BitEncodedInt of System.IO.BinaryReader.
        /// </summary>
        private class BinaryReaderHelper : System.IO.BinaryReader
        {
            public BinaryReaderHelper(Stream input)
                : base(input)
            {
            }

            /// <summary>
            /// Seven bits per byte, low bits first, with the high bit set when more bytes follow.
            /// For example, 300 is stored as 0xAC 0x02, and values below 128 take a single byte.
            /// </summary>
            public int ReadPositiveInteger()
            {
                return Read7BitEncodedInt();
            }

            /// <summary>
            /// Reads a fixed eight bytes, little-endian.
            /// </summary>
            public long ReadPositiveLong()
            {
                return ReadInt64();
            }
        }

        /// <summary>
        /// Id-table implementation: strings and types are written in full the first time their id
        /// appears and afterwards as the id alone.
        /// </summary>
        class Impl2 : IBinaryReaderImplementation
        {
            /// <summary>
            /// Owning reader; Impl2 reads through its helper and calls back into it for types and
            /// serializable objects.
            /// </summary>
            BinaryReader _reader;

            public Impl2(BinaryReader reader)
            {
                _reader = reader;

                _stringTable = new StringWrapper[16];
                _typeTable = new TypeWrapper[16];
            }

            private class StringWrapper
            {
                public string Value;

                public StringWrapper(string value)
                {
                    Value = value;
                }
            }

            /// <summary>
            /// Indexed by string id; ids 0 and 1 are never stored.
            /// </summary>
            private StringWrapper[] _stringTable;

            private void EnsureStringTableCapacity(int id)
            {
                int capacity = _stringTable.Length;
                while (id >= capacity)
                {
                    capacity = (int) (capacity * 1.5m);
                    Array.Resize(ref _stringTable, capacity);
                }
            }

            /// <summary>
            /// Id 0 gives null. Id 1 is followed by a string that is not remembered. Id 2 or above
            /// is followed by the string only on its first occurrence, which is then stored; later
            /// occurrences carry only the id. For example, the ids 5, 5 with "abc" after the first
            /// one yield "abc" twice.
            /// </summary>
            string IBinaryReaderImplementation.ReadString()
            {
                int id = _reader._reader.ReadPositiveInteger();
                if (id == 0)
                {
                    return null;
                }

                if (id == 1)
                {
                    // A length-prefixed string as read by System.IO.BinaryReader, which decodes
                    // UTF-8 when no encoding is given.
                    return _reader._reader.ReadString();
                }

                EnsureStringTableCapacity(id);

                StringWrapper wrapper = _stringTable[id];
                if (wrapper == null)
                {
                    wrapper = new StringWrapper(_reader._reader.ReadString());
                    _stringTable[id] = wrapper;
                }

                return wrapper.Value;
            }

            /// <summary>
            /// A presence byte (0 for null), then a count and the raw bytes; a count of 0 gives a
            /// new empty array rather than null.
            /// </summary>
            byte[] IBinaryReaderImplementation.ReadByteArray()
            {
                if (_reader._reader.ReadByte() == 0)
                {
                    return null;
                }

                int length = _reader.ReadPositiveInteger();
                if (length == 0)
                {
                    return new byte [0];
                }

                return _reader._reader.ReadBytes(length);
            }

            /// <summary>
            /// The element type is read once. Each element is then read with readSystemType true,
            /// so it may name its own subclass, and it must be assignable to the element type.
            /// </summary>
            Array IBinaryReaderImplementation.ReadSerialializableArray(int length)
            {
                Type type = ReadSystemType();

                Array array = Array.CreateInstance(type, length);

                for (int i = 0; i < length; i++)
                {
                    array.SetValue(_reader.ReadSerializableObject(null, type, null, true), i);
                }

                return array;
            }

            /// <summary>
            /// Holds a type name and, once looked up, the resolved Type.
            /// </summary>
            class TypeWrapper
            {
                public Type Value;
                public string TypeName;

                public TypeWrapper(string typeName)
                {
                    TypeName = typeName;
                }
            }

            /// <summary>
            /// Indexed by type id; id 0 means null and is never stored.
            /// </summary>
            private TypeWrapper[] _typeTable;

            private void EnsureTypeTableCapacity(int id)
            {
                int capacity = _typeTable.Length;
                while (id >= capacity)
                {
                    capacity = (int) (capacity * 1.5m);
                    Array.Resize(ref _typeTable, capacity);
                }
            }

            /// <summary>
            /// Shared by both type reads: the name follows the id only the first time that id
            /// appears.
            /// </summary>
            private TypeWrapper ReadSystemTypeWrapper()
            {
                int id = _reader._reader.ReadPositiveInteger();

                if (id == 0)
                {
                    return null;
                }

                EnsureTypeTableCapacity(id);

                TypeWrapper wrapper = _typeTable[id];
                if (wrapper == null)
                {
                    wrapper = new TypeWrapper(_reader._reader.ReadString());
                    _typeTable[id] = wrapper;
                }

                return wrapper;
            }

            /// <summary>
            /// Resolves the name with GetTypeFromName the first time it is needed and caches the
            /// result in the wrapper, so each distinct type is looked up once per stream.
            /// </summary>
            public Type ReadSystemType()
            {
                TypeWrapper wrapper = ReadSystemTypeWrapper();

                if (wrapper == null)
                {
                    return null;
                }

                if (wrapper.Value == null)
                {
                    wrapper.Value = _reader.GetTypeFromName(wrapper.TypeName);
                }

                return wrapper.Value;
            }

            /// <summary>
            /// Returns the name without resolving it, which lets StartDeserialization skip the
            /// lookup when the name matches the expected type.
            /// </summary>
            public string ReadSystemTypeNameOnly()
            {
                TypeWrapper wrapper = ReadSystemTypeWrapper();

                if (wrapper == null)
                {
                    return null;
                }

                return wrapper.TypeName;
            }
        }
    }
}
