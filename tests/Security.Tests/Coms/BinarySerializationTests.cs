/*
 * Round-trip tests for the binary serialization writer and reader. Values go through one
 * BinaryWriter into a MemoryStream and are read back in exactly the same order through a
 * BinaryReader over the bytes. The reader has nothing to resync on, so each Read call must match
 * the Write call at the same position. Item is a small ISerializableEx object graph that checks
 * shared references and cycles come back as the same instances. A last test checks that values the
 * writer cannot encode are refused before any byte follows the header.
 */
using System;
using System.IO;
using System.Linq;
using System.Text;
using System.Xml;
using ELBEFEN.Dravimex.Coms.Serialization;
using ELBEFEN.Dravimex.DataObjects;
using Xunit;
using BinaryReader = ELBEFEN.Dravimex.Coms.Serialization.BinarySerialization.BinaryReader;
using BinaryWriter = ELBEFEN.Dravimex.Coms.Serialization.BinarySerialization.BinaryWriter;

namespace Security.Tests.Coms
{
    public class BinarySerializationTests
    {
        public enum Color { Red, Green, Blue }

        [Flags]
        public enum Options { None = 0, A = 1, B = 2 }

        /// <summary>
        /// Serialize writes Name first and Next second, and Deserialize reads them in that order;
        /// changing the order on one side alone would misalign the stream. Next may be null or
        /// point back to the same object, and the tests use both.
        /// </summary>
        public class Item : ISerializableEx
        {
            public string Name;
            public Item Next;

            public void Serialize(SerializationWriter writer, object state)
            {
                writer.WriteString(Name);
                writer.WriteSerializableObject(Next);
            }

            public void Deserialize(SerializationReader reader, object state)
            {
                Name = reader.ReadString();
                Next = reader.ReadSerializableObject<Item>();
            }
        }

        [Fact]
        public void WriterHeaderGoesOutAtOnceUnbuffered()
        {
            // Both ends of a connection write before they read, so nothing may wait in a buffer.
            var stream = new MemoryStream();
            var writer = new BinaryWriter(stream);
            // Constructing the writer already puts two header bytes into the stream, before any
            // value is written.
            Assert.Equal(new byte[] { 2, 0 }, stream.ToArray());

            writer.WritePositiveInteger(6);
            // The value 6 adds a single byte right after the header, so a small positive integer
            // is written at once and in one byte.
            Assert.Equal(new byte[] { 2, 0, 6 }, stream.ToArray());
        }

        [Fact]
        public void ObjectGraphRoundTrips()
        {
            var when = new DateTime(2024, 2, 29, 13, 45, 10, 123);
            var uid = UID.New();
            var guid = Guid.NewGuid();
            var shared = new Item { Name = "shared" };
            var other = new Item { Name = "other", Next = shared };
            shared.Next = shared; // a cycle back to itself
            const string repeated = "repeated \u00e9 text";
            var doc = new XmlDocument();
            doc.LoadXml("<root a=\"1\"><child>text</child><empty/></root>");

            // The last value, other, must stay last: the read loop below compares every other
            // value with Assert.Equal and checks this one by identity, because Item has no Equals
            // override.
            object[] values = { null, DBNull.Value, "s", 42, 42L, 4.25m, 4.5d, true, when, (short)-4,
                                Color.Blue, typeof(Item), uid, guid, other };
            // On read, each array is checked for its exact runtime type, so object[] must come
            // back as object[]. Edge values such as int.MinValue, the largest decimal and NaN must
            // also survive.
            Array[] arrays =
            {
                new object[] { 1, "a", null, Color.Green },
                new[] { repeated, null, repeated },
                new[] { when, DateTime.MinValue },
                new byte[] { 0, 1, 255 },
                new short[] { -1, short.MaxValue },
                new[] { int.MinValue, 0, int.MaxValue },
                new[] { long.MinValue, long.MaxValue },
                new[] { -1.5m, 79228162514264337593543950335m },
                new[] { double.NaN, -0.5 },
                new[] { true, false },
                new[] { uid, UID.Empty },
                new[] { typeof(int), null, typeof(Item) },
                new[] { Color.Red, Color.Blue },
            };

            var stream = new MemoryStream();
            var w = new BinaryWriter(stream);
            w.WriteByte(7);
            w.WriteShort(short.MinValue);
            w.WriteInteger(-123456);
            w.WritePositiveInteger(300);
            w.WriteLong(long.MinValue);
            w.WritePositiveLong(long.MaxValue);
            w.WriteUInt64(ulong.MaxValue);
            w.WriteDecimal(-1234.5678m);
            w.WriteDouble(Math.PI);
            w.WriteBoolean(true);
            w.WriteDateTime(when);
            w.WriteString(null);
            w.WriteString(repeated);
            w.WriteString(repeated);
            w.WriteString("");
            w.WriteUID(uid);
            w.WriteUID(UID.Empty);
            w.WriteSystemType(typeof(Item));
            w.WriteSystemType(null);
            w.WriteSystemType(typeof(Item));
            // A|B is 3, which is no named member of Options, so this checks that flag combinations
            // survive.
            w.WriteEnumValue(Options.A | Options.B);
            w.WriteEnumInteger(Color.Green);
            w.WriteByteArray(new byte[] { 9, 8, 7 });
            w.WriteByteArray(null);
            w.WriteDataValue(0x0C, "data");
            w.WriteDataValue(0x07, DBNull.Value);
            foreach (object value in values)
                w.WriteObject(value);
            foreach (Array array in arrays)
                w.WriteArray(array);
            // A jagged int array whose outer array holds two int[] of different lengths.
            w.WriteArray(new[] { new[] { 1, 2 }, new[] { 3 } });
            // shared appears twice here and is also reachable from other, and both were already
            // written above. The reader must return the very instances it built earlier in the
            // stream, so reference tracking spans the whole writer, not a single call.
            w.WriteArray(new[] { shared, other, shared });
            w.WriteArray(null);
            w.WriteSerializableObject(shared);
            w.WriteSerializableAbstractObject(new Item { Name = "abstract" });
            w.WriteXmlDocument(null, doc);
            // The sub-stream gets its own BinaryWriter. Inside it, one nested sub-stream is filled
            // but later closed unread, and another gets a fresh BinaryWriter that writes shared in
            // full, so a fresh reader can rebuild it on the read side.
            using (Stream sub = w.OpenWriteStream())
            {
                var sw = new BinaryWriter(sub);
                sw.WriteString("inner");
                // The 50-character string written here is never read, which shows the reader can
                // step past an unread sub-stream.
                using (Stream skipped = sw.OpenWriteStream(4))
                    new BinaryWriter(skipped).WriteString(new string('x', 50));
                using (Stream nested = sw.OpenWriteStream())
                    new BinaryWriter(nested).WriteSerializableObject(shared);
                sw.WriteInteger(99);
            }
            w.WriteString("after");

            // A repeated string is written once and referred to afterwards.
            byte[] bytes = stream.ToArray();
            // The needle is the UTF-8 form of repeated, and every start position in bytes is
            // tested for a match. The string is written twice by WriteString and twice inside the
            // string array, yet only one copy may appear.
            byte[] needle = Encoding.UTF8.GetBytes(repeated);
            int occurrences = Enumerable.Range(0, bytes.Length - needle.Length + 1)
                .Count(i => bytes.Skip(i).Take(needle.Length).SequenceEqual(needle));
            Assert.Equal(1, occurrences);

            var r = new BinaryReader(new MemoryStream(bytes));
            Assert.Equal(7, r.ReadByte());
            Assert.Equal(short.MinValue, r.ReadShort());
            Assert.Equal(-123456, r.ReadInteger());
            Assert.Equal(300, r.ReadPositiveInteger());
            Assert.Equal(long.MinValue, r.ReadLong());
            Assert.Equal(long.MaxValue, r.ReadPositiveLong());
            Assert.Equal(ulong.MaxValue, r.ReadUInt64());
            Assert.Equal(-1234.5678m, r.ReadDecimal());
            // Math.PI is compared exactly, so the double must come back bit for bit.
            Assert.Equal(Math.PI, r.ReadDouble());
            Assert.True(r.ReadBoolean());
            Assert.Equal(when, r.ReadDateTime());
            Assert.Null(r.ReadString());
            Assert.Equal(repeated, r.ReadString());
            Assert.Equal(repeated, r.ReadString());
            Assert.Equal("", r.ReadString());
            Assert.Equal(uid, r.ReadUID());
            Assert.True(r.ReadUID().IsEmpty);
            Assert.Equal(typeof(Item), r.ReadSystemType());
            Assert.Null(r.ReadSystemType());
            Assert.Equal(typeof(Item), r.ReadSystemType());
            Assert.Equal(Options.A | Options.B, r.ReadEnumValue<Options>());
            Assert.Equal(Color.Green, r.ReadEnumInteger<Color>());
            Assert.Equal(new byte[] { 9, 8, 7 }, r.ReadByteArray());
            Assert.Null(r.ReadByteArray());
            Assert.Equal("data", r.ReadDataValue(0x0C));
            Assert.Same(DBNull.Value, r.ReadDataValue(0x07));

            foreach (object expected in values.Take(values.Length - 1))
                Assert.Equal(expected, r.ReadObject());
            var otherBack = Assert.IsType<Item>(r.ReadObject());
            Assert.Equal("other", otherBack.Name);
            Item sharedBack = otherBack.Next;
            Assert.Equal("shared", sharedBack.Name);
            // The cycle comes back as a cycle: the object read back is its own Next.
            Assert.Same(sharedBack, sharedBack.Next);

            foreach (Array expected in arrays)
            {
                Array actual = r.ReadArray();
                // The element type is compared first, then the values through object.Equals.
                // Because of this, double.NaN passes: Double.Equals treats NaN as equal to NaN,
                // unlike ==.
                Assert.Equal(expected.GetType(), actual.GetType());
                // Equals, not xunit's comparer: UID's CompareTo never says two Empty values are equal.
                Assert.True(expected.Cast<object>().SequenceEqual(actual.Cast<object>()), expected.GetType().Name);
            }
            Array jagged = r.ReadArray();
            Assert.Equal(new[] { 1, 2 }, jagged.GetValue(0));
            Assert.Equal(new[] { 3 }, jagged.GetValue(1));
            // Indexes 0 and 2 must be the very instance already read as sharedBack, and index 1
            // must be otherBack.
            var items = Assert.IsType<Item[]>(r.ReadArray());
            Assert.Same(sharedBack, items[0]);
            Assert.Same(otherBack, items[1]);
            Assert.Same(sharedBack, items[2]);
            Assert.Null(r.ReadArray());
            // A standalone serializable object also resolves to the instance read earlier.
            Assert.Same(sharedBack, r.ReadSerializableObject<Item>());
            Assert.Equal("abstract", r.ReadSerializableAbstractObject<Item>().Name);
            Assert.Equal(doc.OuterXml, r.ReadXmlDocument((string)null).OuterXml);
            // The read side mirrors the sub-stream layout with a new BinaryReader per sub-stream,
            // while the unread middle sub-stream is only opened and disposed.
            using (Stream sub = r.OpenReadStream())
            {
                var sr = new BinaryReader(sub);
                Assert.Equal("inner", sr.ReadString());
                using (sr.OpenReadStream())
                {
                    // closed unread: the reader skips it
                }
                using (Stream nested = sr.OpenReadStream())
                {
                    Item inner = new BinaryReader(nested).ReadSerializableObject<Item>();
                    Assert.Equal("shared", inner.Name);
                    // The nested reader rebuilds the cycle from the bytes of the nested stream
                    // alone.
                    Assert.Same(inner, inner.Next);
                }
                // Reading 99 after the skipped and nested sub-streams shows both were consumed to
                // their ends.
                Assert.Equal(99, sr.ReadInteger());
            }
            Assert.Equal("after", r.ReadString());
            // The position equals the length, so every written byte was read and none is left
            // over.
            Assert.Equal(bytes.Length, r.BaseStream.Position);
        }

        [Fact]
        public void UnsupportedValueIsRefusedBeforeAnythingIsWritten()
        {
            var stream = new MemoryStream();
            var w = new BinaryWriter(stream);
            // float and float[] are not supported, and TryWriteObject reports that with false
            // instead of throwing.
            Assert.False(w.TryWriteObject(1.5f));
            Assert.False(w.TryWriteObject(new float[] { 1 }));
            Assert.Throws<ApplicationException>(() => w.WriteObject(new Uri("http://127.0.0.1/")));
            // A length of 2 is just the header, so neither the refused values nor the throwing
            // call left any byte behind.
            Assert.Equal(2, stream.Length);
        }
    }
}
