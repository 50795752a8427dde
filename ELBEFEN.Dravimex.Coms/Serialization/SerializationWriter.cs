/*
 * Abstract base for serializers that pairs each named write with a nameless overload passing null.
 * It also gives defaults that concrete formats may override: positive numbers fall back to the
 * plain writes, types are written as assembly-qualified names, and enum integers as int. Null byte
 * arrays and null arrays are forwarded with length 0, leaving the subclass to tell null from
 * empty. SubWriterStream lets callers stream data into the writer as length-prefixed chunks ended
 * by a zero length, and the bit-array writes pack up to eight flags into one byte.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Xml;
using System.Reflection;
using ELBEFEN.Dravimex.DataObjects;

namespace ELBEFEN.Dravimex.Coms.Serialization
{
    public abstract class SerializationWriter : ISerializationWriter
    {
        /// <summary>
        /// Internal, so only types in this assembly can derive from it.
        /// </summary>
        internal SerializationWriter()
        {
        }

        public abstract SerializationTypes SerializationType { get; }
        
        public abstract void EnterContext(string name);
        public abstract void ExitContext();

        public abstract void WriteString(string name, string value);
        public abstract void WriteByte(string name, byte value);
        public abstract void WriteShort(string name, short value);
        public abstract void WriteInteger(string name, int value);
        /// <summary>
        /// By default the value is written like any integer; a format may override this with a
        /// compact encoding, which its reader must then match.
        /// </summary>
        public virtual void WritePositiveInteger(string name, int value)
        {
            WriteInteger(name, value);
        }

        public abstract void WriteLong(string name, long value);
        public virtual void WritePositiveLong(string name, long value)
        {
            WriteLong(name, value);
        }
        
        public abstract void WriteUInt64(UInt64 value);

        public abstract void WriteDecimal(string name, decimal value);
        public abstract void WriteDouble(string name, double value);

        public abstract void WriteBoolean(string name, bool value);

        public abstract void WriteDateTime(string name, DateTime value);

        public abstract void WriteUID(UID uid);

        public void WriteEnumValue(object value)
        {
            WriteEnumValue(null, value);
        }

        public abstract void WriteEnumValue(string name, object value);

        public void WriteEnumInteger(object value)
        {
            WriteEnumInteger(null, value);
        }

        /// <summary>
        /// The unboxing cast needs a boxed int, or a boxed enum whose underlying type is int; other
        /// underlying types throw InvalidCastException.
        /// </summary>
        public virtual void WriteEnumInteger(string name, object value)
        {
            WriteInteger(name, (int) value);
        }

        /// <summary>
        /// A null type is written as a null string; otherwise the assembly-qualified name carries
        /// the assembly, so the type can be found again on read.
        /// </summary>
        public virtual void WriteSystemType(string name, Type type)
        {
            if (type == null)
            {
                WriteString(name, null);
                return;
            }

            WriteString(name, type.AssemblyQualifiedName);
        }

        public abstract void WriteDataValue(string name, int fldType, object value);
        
        /// <summary>
        /// Turns a false result from the subclass's TryWriteObject into an ApplicationException
        /// that names the value's type.
        /// </summary>
        public virtual void WriteObject(string name, object value)
        {
            if (!TryWriteObject(name, value))
            {
                throw new ApplicationException("Type is not serializable: " + value.GetType().FullName);
            }
        }

        public void WriteShort(short value)
        {
            WriteShort(null, value);
        }

        public void WriteInteger(int value)
        {
            WriteInteger(null, value);
        }

        public void WritePositiveInteger(int value)
        {
            WritePositiveInteger(null, value);
        }

        public void WriteLong(long value)
        {
            WriteLong(null, value);
        }

        public void WritePositiveLong(long value)
        {
            WritePositiveLong(null, value);
        }

        public void WriteDecimal(decimal value)
        {
            WriteDecimal(null, value);
        }

        public void WriteDouble(double value)
        {
            WriteDouble(null, value);
        }
        
        public void WriteBoolean(bool value)
        {
            WriteBoolean(null, value);
        }

        public void WriteDateTime(DateTime value)
        {
            WriteDateTime(null, value);
        }
        
        public void WriteDataValue(int fldType, object value)
        {
            WriteDataValue(null, fldType, value);
        }
        
        public void WriteSystemType(Type type)
        {
            WriteSystemType(null, type);
        }

        public void WriteObject(object value)
        {
            WriteObject(null, value);
        }

        public bool TryWriteObject(object value)
        {
            return TryWriteObject(null, value);
        }
        
        public abstract bool TryWriteObject(string name, object value);

        /// <summary>
        /// A null array is passed on with length 0, the same as an empty one, so the subclass
        /// receives the null reference itself to tell them apart.
        /// </summary>
        public void WriteByteArray(string name, byte[] value)
        {
            if (value == null)
            {
                WriteByteArray(name, value, 0);
                return;
            }

            WriteByteArray(name, value, value.Length);
        }

        public void WriteByteArray(byte[] value)
        {
            WriteByteArray(null, value);
        }

        public void WriteByteArray(byte[] value, int length)
        {
            WriteByteArray(null, value, length);
        }

        public abstract void WriteByteArray(string name, byte[] value, int length);

        /// <summary>
        /// No length is written, so the reader must be given the count separately, as with
        /// ReadByteArrayWithLength.
        /// </summary>
        public abstract void WriteByteArrayWithoutLength(byte[] value);

        /// <summary>
        /// Writes the raw bytes buffer[offset] through buffer[offset + length - 1] with no framing;
        /// SubWriterStream uses it for chunk payloads.
        /// </summary>
        internal abstract void WriteBytes(byte[] buffer, int offset, int length);

        public void WriteArray(Array array)
        {
            WriteArray(null, array);
        }

        public void WriteArray(string name, Array array)
        {
            if (array == null)
            {
                WriteArray(name, array, 0);
                return;
            }

            WriteArray(name, array, array.Length);
        }

        public abstract void WriteArray(string name, Array array, int length);

        public void WriteSerializableObject(string name, ISerializableEx value)
        {
            WriteSerializableObject(name, value, null);
        }

        public void WriteSerializableObject(ISerializableEx value)
        {
            WriteSerializableObject(null, value, null);
        }

        public void WriteSerializableObject(ISerializableEx value, object state)
        {
            WriteSerializableObject(null, value, state);
        }

        public abstract void WriteSerializableObject(string name, ISerializableEx value, object state);

        /// <summary>
        /// The explicit interface forms cast to ISerializableEx, so a value of another type throws
        /// InvalidCastException.
        /// </summary>
        void ISerializationWriter.WriteSerializableObject(object value)
        {
            WriteSerializableObject((ISerializableEx) value);
        }

        public void WriteSerializableAbstractObject(ISerializableEx value)
        {
            WriteSerializableAbstractObject(null, value);
        }

        public abstract void WriteSerializableAbstractObject(string name, ISerializableEx value);

        void ISerializationWriter.WriteSerializableAbstractObject(object value)
        {
            WriteSerializableAbstractObject((ISerializableEx) value);
        }

        /// <summary>
        /// Only DocumentElement is written; other top-level nodes such as declarations and comments
        /// are not.
        /// </summary>
        public virtual void WriteXmlDocument(string name, XmlDocument document)
        {
            WriteXmlElement(name, document.DocumentElement);
        }

        public abstract void WriteXmlElement(string name, XmlElement element);

        /// <summary>
        /// Each attribute is four strings inside a named context, in the order prefix, local name,
        /// namespace URI and text; a reader must consume them in the same order.
        /// </summary>
        public virtual void WriteXmlAttribute(string name, XmlAttribute attrib)
        {
            EnterContext(name);

            WriteString("Prefix", attrib.Prefix);
            WriteString("LocalName", attrib.LocalName);
            WriteString("NamespaceUri", attrib.NamespaceURI);
            WriteString("InnerText", attrib.InnerText);

            ExitContext();
        }

        public void WriteAssembly(Assembly assembly)
        {
            WriteAssembly(null, assembly);
        }

        /// <summary>
        /// Reads the assembly's file from disk through Location and writes its bytes as a byte
        /// array, so the assembly must have been loaded from a file.
        /// </summary>
        public void WriteAssembly(string name, Assembly assembly)
        {
            // Get assembly bytes
            byte[] buffer = File.ReadAllBytes(assembly.Location);
            WriteByteArray(name, buffer);
        }

        public void WriteString(string value)
        {
            WriteString(null, value);
        }

        public void WriteByte(byte value)
        {
            WriteByte(null, value);
        }

        public abstract object GetContent();

        /// <summary>
        /// Write-only stream that collects bytes and forwards them to the writer in chunks. Each
        /// chunk is a positive-integer length followed by the bytes, and Close writes a length of 0
        /// as the terminator.
        /// </summary>
        private class SubWriterStream : Stream
        {
            private SerializationWriter _writer;
            private int _bufferSize;
            private MemoryStream _buffer;

            internal SubWriterStream(SerializationWriter writer, int bufferSize)
            {
                _writer = writer;
                _bufferSize = bufferSize;
                _buffer = new MemoryStream();
            }

            public override void Write(byte[] buffer, int offset, int count)
            {
                _buffer.Write(buffer, offset, count);

                // The flush happens once the buffer reaches the threshold, so a chunk can exceed
                // bufferSize: with 1024, writes of 600 and 600 bytes produce a single 1200-byte
                // chunk.
                if (_buffer.Length >= _bufferSize)
                {
                    Flush();
                }
            }

            public override void Flush()
            {
                // An empty flush writes nothing, so a 0 length appears only as the terminator
                // written by Close.
                if (_buffer.Length > 0)
                {
                    _writer.WritePositiveInteger((int) _buffer.Length);
                    // GetBuffer exposes the internal array, which may be longer than the data, so
                    // only the first Length bytes are written; SetLength(0) then reuses the same
                    // buffer.
                    _writer.WriteBytes(_buffer.GetBuffer(), 0, (int)_buffer.Length);
                    _buffer.SetLength(0);
                }
            }

            public override void Close()
            {
                // Clearing _writer makes a repeated Close write nothing, so the terminator appears
                // once. Values written to the writer directly while this stream is open land
                // between its chunks.
                if (_writer != null)
                {
                    Flush();

                    _writer.WritePositiveInteger(0);

                    _writer = null;
                    _buffer = null;
                }

                base.Close();
            }

            public override bool CanRead
            {
                get { return false; }
            }

            public override bool CanSeek
            {
                get { return false; }
            }

            public override bool CanWrite
            {
                get { return true; }
            }

            public override long Length
            {
                get { throw new NotSupportedException(); }
            }

            public override long Position
            {
                get { throw new NotSupportedException(); }
                set { throw new NotSupportedException(); }
            }

            public override int Read(byte[] buffer, int offset, int count)
            {
                throw new NotSupportedException();
            }

            public override long Seek(long offset, SeekOrigin origin)
            {
                throw new NotSupportedException();
            }

            public override void SetLength(long value)
            {
                throw new NotSupportedException();
            }
        }

        /// <summary>
        /// Packs the flags into one byte by adding the SpecialValues constant assigned to each
        /// position for every true argument; a reader must unpack them in the same argument order.
        /// The larger overloads extend the same scheme.
        /// </summary>
        public void WriteBitArray(bool value1, bool value2)
        {
            byte bitArray = 0;
            if (value1)
            {
                bitArray += SpecialValues.Byte1;
            }
            if (value2)
            {
                bitArray += SpecialValues.Byte2;
            }
            WriteByte(bitArray);
        }

        public void WriteBitArray(bool value1, bool value2, bool value3)
        {
            byte bitArray = 0;
            if (value1)
            {
                bitArray += SpecialValues.Byte1;
            }
            if (value2)
            {
                bitArray += SpecialValues.Byte2;
            }
            if (value3)
            {
                bitArray += SpecialValues.Byte4;
            }
            WriteByte(bitArray);
        }

        public void WriteBitArray(bool value1, bool value2, bool value3, bool value4)
        {
            byte bitArray = 0;
            if (value1)
            {
                bitArray += SpecialValues.Byte1;
            }
            if (value2)
            {
                bitArray += SpecialValues.Byte2;
            }
            if (value3)
            {
                bitArray += SpecialValues.Byte4;
            }
            if (value4)
            {
                bitArray += SpecialValues.Byte8;
            }
            WriteByte(bitArray);
        }

        public void WriteBitArray(bool value1, bool value2, bool value3, bool value4, bool value5)
        {
            byte bitArray = 0;
            if (value1)
            {
                bitArray += SpecialValues.Byte1;
            }
            if (value2)
            {
                bitArray += SpecialValues.Byte2;
            }
            if (value3)
            {
                bitArray += SpecialValues.Byte4;
            }
            if (value4)
            {
                bitArray += SpecialValues.Byte8;
            }
            if (value5)
            {
                bitArray += SpecialValues.Byte16;
            }
            WriteByte(bitArray);
        }

        public void WriteBitArray(bool value1, bool value2, bool value3, bool value4, bool value5, bool value6)
        {
            byte bitArray = 0;
            if (value1)
            {
                bitArray += SpecialValues.Byte1;
            }
            if (value2)
            {
                bitArray += SpecialValues.Byte2;
            }
            if (value3)
            {
                bitArray += SpecialValues.Byte4;
            }
            if (value4)
            {
                bitArray += SpecialValues.Byte8;
            }
            if (value5)
            {
                bitArray += SpecialValues.Byte16;
            }
            if (value6)
            {
                bitArray += SpecialValues.Byte32;
            }
            WriteByte(bitArray);
        }

        public void WriteBitArray(bool value1, bool value2, bool value3, bool value4, bool value5, bool value6, bool value7)
        {
            byte bitArray = 0;
            if (value1)
            {
                bitArray += SpecialValues.Byte1;
            }
            if (value2)
            {
                bitArray += SpecialValues.Byte2;
            }
            if (value3)
            {
                bitArray += SpecialValues.Byte4;
            }
            if (value4)
            {
                bitArray += SpecialValues.Byte8;
            }
            if (value5)
            {
                bitArray += SpecialValues.Byte16;
            }
            if (value6)
            {
                bitArray += SpecialValues.Byte32;
            }
            if (value7)
            {
                bitArray += SpecialValues.Byte64;
            }
            WriteByte(bitArray);
        }

        /// <summary>
        /// Eight flags use every constant from SpecialValues.Byte1 to SpecialValues.Byte128.
        /// </summary>
        public void WriteBitArray(bool value1, bool value2, bool value3, bool value4, bool value5, bool value6, bool value7, bool value8)
        {
            byte bitArray = 0;
            if (value1)
            {
                bitArray += SpecialValues.Byte1;
            }
            if (value2)
            {
                bitArray += SpecialValues.Byte2;
            }
            if (value3)
            {
                bitArray += SpecialValues.Byte4;
            }
            if (value4)
            {
                bitArray += SpecialValues.Byte8;
            }
            if (value5)
            {
                bitArray += SpecialValues.Byte16;
            }
            if (value6)
            {
                bitArray += SpecialValues.Byte32;
            }
            if (value7)
            {
                bitArray += SpecialValues.Byte64;
            }
            if (value8)
            {
                bitArray += SpecialValues.Byte128;
            }
            WriteByte(bitArray);
        }

        #region List support

        /// <summary>
        /// Named form for subclasses, which write whatever list header their format needs.
        /// </summary>
        public abstract void BeginListContext(string itemName, int itemCount);
        
        /// <summary>
        /// Through the interface, the count is written directly as a positive integer whatever the
        /// subclass, and the interface's end and item calls write nothing; the binary reader's
        /// BeginListContext likewise reads only a count.
        /// </summary>
        void ISerializationWriter.BeginListContext(int itemCount)
        {
            WritePositiveInteger(itemCount);
        }

        public abstract void EndListContext();

        void ISerializationWriter.EndListContext()
        {
        }

        public abstract void BeginListItemContext();

        void ISerializationWriter.BeginListItemContext()
        {
        }

        public abstract void EndListItemContext();
        
        void ISerializationWriter.EndListItemContext()
        {
        }
        #endregion

        /// <summary>
        /// Uses a chunk threshold of 1024 bytes.
        /// </summary>
        public Stream OpenWriteStream()
        {
            return OpenWriteStream(1024);
        }

        /// <summary>
        /// The returned stream writes into this writer and must be closed to emit the terminating
        /// zero length.
        /// </summary>
        public Stream OpenWriteStream(int bufferSize)
        {
            return new SubWriterStream(this, bufferSize);
        }
    }
}
