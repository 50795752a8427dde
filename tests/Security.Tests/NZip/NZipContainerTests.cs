/*
 * Round-trips an NZip container through a MemoryStream. It writes one compressed file entry and
 * one entry of a registered custom type. It then rewinds the same stream, reopens it for reading,
 * and checks entry types, names, timestamps and data. The custom type is registered on both the
 * writing and the reading container. The writing container is disposed before the stream is read.
 */
using System;
using System.IO;
using System.Linq;
using System.Text;
using ELBEFEN.Dravimex.NZip;
using Xunit;

namespace Security.Tests.NZip
{
    public class NZipContainerTests
    {
        // An entry type of a subclass's own, with a header field of its own.
        public class NoteEntry : NZipEntry
        {
            /// <summary>
            /// OnSerialize writes this field into the entry's header and OnDeserialize reads it
            /// back. BinaryWriter.Write(string) adds a length prefix, which ReadString consumes.
            /// </summary>
            public string Note;

            public NoteEntry() { }

            protected override void OnSerialize(NZipContainer container, Stream stream)
            {
                new BinaryWriter(stream).Write(Note);
            }

            protected override void OnDeserialize(Stream stream)
            {
                Note = new BinaryReader(stream).ReadString();
            }
        }

        static byte[] Bytes(int count)
        {
            byte[] data = new byte[count];
            for (int i = 0; i < count; i++)
                data[i] = (byte)(i % 251);
            return data;
        }

        static byte[] ReadAll(Stream stream)
        {
            using (MemoryStream ms = new MemoryStream())
            {
                stream.CopyTo(ms);
                return ms.ToArray();
            }
        }

        [Fact]
        public void CompressedFileEntryAndRegisteredEntryTypeRoundTrip()
        {
            DateTime written = new DateTime(2024, 3, 5, 10, 20, 30, 123, DateTimeKind.Utc);
            byte[] fileData = Bytes(100000);
            MemoryStream store = new MemoryStream();

            using (NZipContainer container = new NZipContainer(store, NZipContainer.OpenModes.Write))
            {
                container.RegisterEntryType(typeof(NoteEntry));
                NZipFileEntry file = new NZipFileEntry("docs/sub/page.bin", written);
                // Compression is set up on the entry before its data is written.
                CompressionStorageProvider.Configure(file);
                file.WriteDataStream(container, new MemoryStream(fileData));

                NoteEntry note = new NoteEntry { Note = "hello" };
                note.WriteDataStream(container, new MemoryStream(Encoding.UTF8.GetBytes("note body")));
            }
            Assert.True(store.Length < fileData.Length);

            // The same stream is read back, so it must be rewound first.
            store.Position = 0;
            using (NZipContainer container = new NZipContainer(store, NZipContainer.OpenModes.Read))
            {
                container.RegisterEntryType(typeof(NoteEntry));
                Assert.Equal(2, container.Entries.Count);

                NZipFileEntry file = Assert.IsType<NZipFileEntry>(container.Entries[0]);
                Assert.Equal("page.bin", file.FileName);
                // The name "docs/sub/page.bin" splits into FileName "page.bin" and Path
                // "docs\\sub", with the slash read back as a backslash.
                Assert.Equal("docs\\sub", file.Path);
                Assert.Equal(written, file.LastWriteTime);
                // Both the milliseconds and the Utc kind must survive the round trip.
                Assert.Equal(DateTimeKind.Utc, file.LastWriteTime.Kind);
                Assert.True(CompressionStorageProvider.IsConfigured(file));
                using (Stream data = file.OpenDataStream())
                    Assert.Equal(fileData, ReadAll(data));

                NoteEntry note = Assert.IsType<NoteEntry>(container.Entries[1]);
                Assert.Equal("hello", note.Note);
                using (Stream data = note.OpenDataStream())
                    Assert.Equal("note body", Encoding.UTF8.GetString(ReadAll(data)));
            }
        }
    }
}
