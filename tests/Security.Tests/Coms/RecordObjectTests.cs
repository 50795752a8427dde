/*
 * Checks that record objects survive a binary write and read through the serialization writer and
 * reader. Two record shapes are exercised: one whose fields are found and written automatically by
 * version attribute, and one that writes its two fields by hand after the base record data.
 * RoundTrip writes into a memory stream, rewinds it and reads a new instance back, so each test
 * compares a freshly read object with the one it built. The tests cover null fields, state flags,
 * change notification after reading, older-version streams, shared child references and refusal of
 * a newer-version stream.
 */
using System;
using System.Collections.Generic;
using System.IO;
using ELBEFEN.Dravimex.Coms.ObjectModel;
using ELBEFEN.Dravimex.Coms.Serialization;
using Xunit;
using BinaryReader = ELBEFEN.Dravimex.Coms.Serialization.BinarySerialization.BinaryReader;
using BinaryWriter = ELBEFEN.Dravimex.Coms.Serialization.BinarySerialization.BinaryWriter;

namespace Security.Tests.Coms
{
    public class RecordObjectTests
    {
        /// <summary>
        /// Enum member of the auto record; the test expects Kind.Second to come back unchanged from
        /// a version 1 stream.
        /// </summary>
        public enum Kind { First, Second }

        // Auto-serialized record: fields are found by reflection and written by version.
        public class AutoRecord : RecordObject
        {
            public StringDataField Name;
            /// <summary>
            /// Marked for version 2, so a record written as version 1 leaves it out, and the reader
            /// still gives a field object that reports IsNull.
            /// </summary>
            [MemberSerialization(2)]
            public DateTimeDataField Added;
            /// <summary>
            /// Marked for version 1, so it is written in a version 1 stream and read back.
            /// </summary>
            [MemberSerialization(1)]
            public Kind Kind;
            /// <summary>
            /// Carries no attribute, yet the test expects it in a version 1 stream, with a child
            /// added twice reading back as one shared instance.
            /// </summary>
            public RecordObjectList<AutoRecord> Children;
            /// <summary>
            /// Marked -1; the test expects it never written, so it reads back null even when a
            /// value was set.
            /// </summary>
            [MemberSerialization(-1)]
            public StringDataField NeverWritten;

            /// <summary>
            /// With AutoInitialize on, the fields can be used right after this constructor without
            /// being assigned, as the test does with Name and Added.
            /// </summary>
            public AutoRecord() { }
            /// <summary>
            /// Writes the record at the given version instead of the current one; the tests use 1
            /// (older) and 3 (newer than 2).
            /// </summary>
            public AutoRecord(int version) : base(version) { }

            /// <summary>
            /// The highest version this type reads; a stream of version 3 makes reading throw
            /// VersionNewerThanExpectedException.
            /// </summary>
            protected override int CurrentImplementationVersion { get { return 2; } }
            protected override bool AutoSerialize { get { return true; } }
            protected override bool AutoInitialize { get { return true; } }
        }

        // Hand-written record, the way a batch keeps its fields.
        public class Batch : RecordObject
        {
            public StringDataField Description;
            public DateTimeDataField TimeStarted;
            /// <summary>
            /// Filled only by OnDataFieldValueChanged; it stays null until a field reports its
            /// first change.
            /// </summary>
            public List<IDataField> ChangedAfterRead;

            public Batch()
            {
                // The record is passed as owner so that value changes on these fields are reported
                // to it.
                Description = new StringDataField(this);
                TimeStarted = new DateTimeDataField(this);
            }

            protected override int CurrentImplementationVersion { get { return 1; } }

            protected override void OnSerialize(SerializationWriter writer, object state)
            {
                // Base data such as ID and flags goes first; OnDeserialize must read in exactly
                // this order or the fields get each other's bytes.
                base.OnSerialize(writer, state);
                writer.WriteSerializableObject(Description);
                writer.WriteSerializableObject(TimeStarted);
            }

            protected override void OnDeserialize(SerializationReader reader, object state)
            {
                base.OnDeserialize(reader, state);
                // Passing this as owner lets the read fields report changes, since no constructor
                // runs on a read record.
                Description = reader.ReadSerializableObject<StringDataField>(this);
                TimeStarted = reader.ReadSerializableObject<DateTimeDataField>(this);
            }

            /// <summary>
            /// Creates the list on first use and appends every reported field, in order.
            /// </summary>
            protected override void OnDataFieldValueChanged(IDataField field)
            {
                (ChangedAfterRead ?? (ChangedAfterRead = new List<IDataField>())).Add(field);
            }
        }

        private static T RoundTrip<T>(ISerializableEx value) where T : ISerializableEx
        {
            var stream = new MemoryStream();
            new BinaryWriter(stream).WriteSerializableObject(value);
            // Rewinds so the reader starts at the first written byte instead of at the end of the
            // stream.
            stream.Position = 0;
            return new BinaryReader(stream).ReadSerializableObject<T>();
        }

        [Fact]
        public void RecordWithStringAndDateFieldsRoundTripsWithOneFieldNull()
        {
            // IsNew is set so the test can check the flag survives the round trip.
            var batch = new Batch { IsNew = true };
            batch.ID.Value = "b1";
            batch.TimeStarted.Value = new DateTime(2025, 3, 4, 5, 6, 7);
            batch.Description.Value = "will be cleared";
            // SetNull after a value was assigned: the read copy must be null, and Value gives null
            // through both the typed and the interface property.
            batch.Description.SetNull();

            Batch back = RoundTrip<Batch>(batch);

            Assert.Equal("b1", back.ID.Value);
            Assert.Equal(new DateTime(2025, 3, 4, 5, 6, 7), back.TimeStarted.Value);
            Assert.False(back.TimeStarted.IsNull);
            Assert.True(back.Description.IsNull);
            Assert.Null(back.Description.Value);
            Assert.Null(((IDataField)back.Description).Value);
            Assert.True(back.IsNew);
            Assert.False(back.IsDeleted);

            // The reader runs no constructor: the fields learn their owner from the read state.
            Assert.Null(back.ChangedAfterRead);
            back.Description.Value = "new";
            // Assigning an equal value again raises no change: the expected list holds Description
            // only once.
            back.Description.Value = "new";
            // DBNull counts as a change and leaves ID null, so the list ends as Description then
            // ID.
            back.ID.SetValueFromObject(DBNull.Value);
            Assert.Equal(new IDataField[] { back.Description, back.ID }, back.ChangedAfterRead);
            Assert.True(back.ID.IsNull);
        }

        [Fact]
        public void AutoSerializedRecordReadsOlderVersionAndRefusesNewer()
        {
            var child = new AutoRecord();
            child.Name.Value = "child";
            var old = new AutoRecord(1) { Kind = Kind.Second };
            old.ID.Value = "id";
            old.Name.Value = "old";
            old.Added.Value = new DateTime(2020, 1, 1); // version 2 field: not in a version 1 stream
            old.NeverWritten.Value = "x";
            old.Children.Add(child);
            // The same child is added twice to check that a shared reference reads back as one
            // object.
            old.Children.Add(child);

            AutoRecord back = RoundTrip<AutoRecord>(old);

            Assert.Equal("id", back.ID.Value);
            Assert.Equal("old", back.Name.Value);
            Assert.Equal(Kind.Second, back.Kind);
            Assert.NotNull(back.Added);
            Assert.True(back.Added.IsNull);
            Assert.True(back.NeverWritten.IsNull);
            Assert.Equal(2, back.Children.Count);
            Assert.Equal("child", back.Children[0].Name.Value);
            Assert.Same(back.Children[0], back.Children[1]);

            // Version 3 exceeds the current version 2, so reading the written stream must fail.
            var newer = new AutoRecord(3);
            newer.Name.Value = "from the future";
            Assert.Throws<VersionNewerThanExpectedException>(() => RoundTrip<AutoRecord>(newer));
        }
    }
}
