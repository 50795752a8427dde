/*
 * Writes and reads objects in a binary stream that begins with the object's version number, so
 * data stored by older code can still be read. VersionSerializableObject holds the version; when
 * AutoSerialize is on, it finds fields by reflection, sorts them by name and handles only those
 * whose member version is between zero and the stored version. Fields newer than the stored
 * version are given fresh values through OnInitializeField instead of being read. RecordObject
 * adds data-field and record-list handling plus ID, deleted and new flags after the base data, and
 * RecordObjectList carries lists of records in two distinct stream layouts.
 */
using System;
using System.Collections.Generic;
using System.Reflection;

using ELBEFEN.Dravimex.Coms.Serialization;

namespace ELBEFEN.Dravimex.Coms.ObjectModel
{
    public abstract class VersionSerializableObject : ISerializableEx
    {
        /// <summary>
        /// A sentinel constructor argument meaning "use CurrentImplementationVersion"; it cannot
        /// clash with a real version because negative versions are refused.
        /// </summary>
        internal static readonly int DefaultVersion = Int32.MinValue;

        /// <summary>
        /// Version of the stream layout: it controls which fields are written or read and is itself
        /// the first value written.
        /// </summary>
        private int _version;

        /// <summary>
        /// The constructor calls virtual members (CurrentImplementationVersion, AutoInitialize,
        /// OnInitializeField), so overrides run before any derived constructor body and must not
        /// rely on state that body sets.
        /// </summary>
        public VersionSerializableObject() : this(DefaultVersion) { }
        /// <summary>
        /// For example, new Foo() with CurrentImplementationVersion 3 stores 3; new Foo(1) stores
        /// 1, giving the older layout; new Foo(-1) throws.
        /// </summary>
        public VersionSerializableObject(int version)
        {
            if (version == Int32.MinValue)
                _version = this.CurrentImplementationVersion;
            else
                _version = version;

            if (_version < 0)
                throw new ApplicationException("The CurrentImplementationVersion cannot be less than zero.");

            if (this.AutoInitialize)
            {
                // GetFields on the runtime type does not return private fields declared in base
                // classes, so only the subclass's own fields and inherited non-private ones such
                // as ID are offered for initialization.
                FieldInfo[] fields = this.GetType().GetFields(BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.Instance);
                foreach (FieldInfo fieldInfo in fields)
                {
                    int fieldVersion = MemberSerializationAttribute.GetVersion(fieldInfo);
                    this.OnInitializeField(fieldInfo, fieldVersion);
                }
            }
        }

        /// <summary>
        /// Hook called once for each reflected field, with the version taken from its member
        /// attribute; the base does nothing.
        /// </summary>
        protected virtual void OnInitializeField(FieldInfo fieldInfo, int fieldVersion) { }

        #region Versioning
        [Obsolete("Use CurrentImplementationVersion instead.")]
        protected virtual int CurrentVersion { get { return 0; } }
        /// <summary>
        /// Falls back to the obsolete CurrentVersion, so a subclass overriding either property sets
        /// the version, and one overriding neither gets 0.
        /// </summary>
        protected virtual int CurrentImplementationVersion { get { return this.CurrentVersion; } }

        [Obsolete("Use SerializationVersion instead.")]
        public int Version { get { return _version; } }

        [Obsolete("Use SerializationVersion instead.")]
        protected void SetVersion(int version) { _version = version; }

        /// <summary>
        /// The same backing value as the obsolete Version and SetVersion members.
        /// </summary>
        protected int SerializationVersion { get { return _version; } set { _version = value; } }
        #endregion Versioning

        #region CustomSerialization
        void ISerializableEx.Deserialize(SerializationReader reader, object state)
        {
            // The upgrade below must come after the read, because the stored version has already
            // chosen which fields were read; afterwards the next Serialize writes the current
            // layout.
            this.OnDeserialize(reader, state);
            if (this.UseCurrentVersionAfterDeserialize && this.SerializationVersion != this.CurrentImplementationVersion)
                _version = this.CurrentImplementationVersion;
        }
        void ISerializableEx.Serialize(SerializationWriter writer, object state)
        {
            this.OnSerialize(writer, state);
        }

        protected virtual void OnSerialize(SerializationWriter writer, object state)
        {
            // Written before any field so the reader learns which fields follow before reading
            // them.
            writer.WritePositiveInteger(_version); // Performance friendly.

            if (this.AutoSerialize)
            {
                // Example: with _version 2, fields A (version 1) and B (version 3) give only A in
                // the stream; a negative member version keeps the field out of the stream at any
                // version.
                List<FieldInfo> fields = new List<FieldInfo>(this.GetType().GetFields(BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic));
                fields.Sort(new FieldInfoSorter()); // Ascending order.
                foreach (FieldInfo fieldInfo in fields)
                {
                    int fieldVersion = MemberSerializationAttribute.GetVersion(fieldInfo);
                    if (fieldVersion >= 0 && fieldVersion <= _version)
                        this.OnSerializeField(writer, fieldInfo, fieldVersion);
                }
            }
        }
        protected virtual void OnSerializeField(SerializationWriter writer, FieldInfo fieldInfo, int fieldVersion)
        {
            // Only ISerializableEx and enum fields are handled at this level; fields of other
            // types are neither written here nor read in OnDeserializeField, so subclasses add
            // types by overriding both methods in step.
            if (typeof(ISerializableEx).IsAssignableFrom(fieldInfo.FieldType))
                writer.WriteSerializableAbstractObject((ISerializableEx)fieldInfo.GetValue(this)); // value can be null here.
            else if (fieldInfo.FieldType.IsEnum)
                writer.WriteEnumValue(fieldInfo.GetValue(this)); // NOTE: Boxing!!!
        }
        
        protected virtual void OnDeserialize(SerializationReader reader, object state)
        {
            // Overwrites the version chosen by the constructor with the stored one, so the field
            // filter in AutoDeserialize matches the writer's.
            _version = reader.ReadPositiveInteger(); // Performance friendly.
            // A stream written with a higher version than this code knows may contain fields it
            // cannot place, so reading stops with an exception unless a subclass turns the check
            // off.
            if (this.VerifyNotNewerVersion)
                if (_version > this.CurrentImplementationVersion)
                    throw new VersionNewerThanExpectedException(this.GetType());

            // Called after the version is known but before any field is read.
            this.OnVersionDeserialized(); // Designed to use version specific initializations.

            if (this.AutoSerialize)
                this.AutoDeserialize(reader, state);
        }

        /// <summary>
        /// Mirrors OnSerialize field by field: same reflection, same name order, same version
        /// filter. Any change to one side must be made on the other or the stream is misread.
        /// </summary>
        protected void AutoDeserialize(SerializationReader reader, object state)
        {
            List<FieldInfo> fields = new List<FieldInfo>(this.GetType().GetFields(BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic));
            fields.Sort(new FieldInfoSorter()); // Ascending order.
            foreach (FieldInfo fieldInfo in fields)
            {
                int fieldVersion = MemberSerializationAttribute.GetVersion(fieldInfo);
                // Example: data stored at version 2 read by code whose field C has version 3
                // leaves C unread and passes it to OnInitializeField for a default value.
                if (fieldVersion >= 0 && fieldVersion <= _version) // Do not ignore.
                    this.OnDeserializeField(reader, fieldInfo, fieldVersion);
                else
                    this.OnInitializeField(fieldInfo, fieldVersion);
            }
        }
        protected virtual void OnVersionDeserialized() { }
        /// <summary>
        /// The same two field kinds as OnSerializeField, in the same order of checks.
        /// </summary>
        protected virtual void OnDeserializeField(SerializationReader reader, FieldInfo fieldInfo, int fieldVersion)
        {
            if (typeof(ISerializableEx).IsAssignableFrom(fieldInfo.FieldType))
                fieldInfo.SetValue(this, reader.ReadSerializableAbstractObject());
            else if (fieldInfo.FieldType.IsEnum)
                fieldInfo.SetValue(this, reader.ReadEnumValue(fieldInfo.FieldType)); // NOTE: Boxing!!!
        }
        #endregion CustomSerialization

        #region Configuration
        private class FieldInfoSorter : IComparer<FieldInfo>
        {
            public int Compare(FieldInfo x, FieldInfo y)
            {
                // The invariant-culture comparison of names fixes the stream order for fields.
                // Changing it would reorder data that is already stored.
                return String.Compare(x.Name, y.Name, StringComparison.InvariantCulture);
            }
        }

        /// <summary>
        /// All four switches are off by default except the newer-version check; subclasses opt in
        /// by overriding.
        /// </summary>
        protected virtual bool AutoSerialize { get { return false; } }
        protected virtual bool AutoInitialize { get { return false; } }
        protected virtual bool UseCurrentVersionAfterDeserialize { get { return false; } }
        protected virtual bool VerifyNotNewerVersion { get { return true; } }
        #endregion Configuration
    }

    /// <summary>
    /// Stream layout after the base version and auto fields: ID only when AutoSerialize is off,
    /// then the deleted flag, then the new flag.
    /// </summary>
    public abstract class RecordObject : VersionSerializableObject, IDataFieldOwner
    {
        // NOTE: Fields must be public.
        #region GlobalFields
        public StringDataField ID;
        #endregion GlobalFields

        #region Fields
        /// <summary>
        /// Private fields of this class are not returned by reflection on a subclass type, so these
        /// flags are written explicitly rather than through the field loop.
        /// </summary>
        private bool _isDeleted;
        private bool _isNew;
        #endregion Fields

        public RecordObject() : this(DefaultVersion) { }
        public RecordObject(int version) : base(version)
        {
            // With AutoInitialize on, the base constructor's initialization pass is left to create
            // ID along with the other data fields.
            if (!this.AutoInitialize)
                this.ID = new StringDataField(this);
        }

        #region CustomSerialization
        /// <summary>
        /// Gives data fields a new instance owned by this record and record lists an empty list;
        /// other fields go to the base hook.
        /// </summary>
        protected override void OnInitializeField(FieldInfo fieldInfo, int fieldVersion)
        {
            if (typeof(IDataField).IsAssignableFrom(fieldInfo.FieldType)) // Must use open generics check.
                fieldInfo.SetValue(this, this.CreateDataField(fieldInfo.FieldType));
            else if (fieldInfo.FieldType.IsGenericType && typeof(RecordObjectList<>).IsAssignableFrom(fieldInfo.FieldType.GetGenericTypeDefinition()))
                fieldInfo.SetValue(this, Activator.CreateInstance(fieldInfo.FieldType));
            else
                base.OnInitializeField(fieldInfo, fieldVersion);
        }

        /// <summary>
        /// Must stay in the same order as OnDeserialize: base data, optional ID, deleted flag, new
        /// flag.
        /// </summary>
        protected override void OnSerialize(SerializationWriter writer, object state)
        {
            base.OnSerialize(writer, state);

            // With AutoSerialize on, the public ID field is left to the reflective field loop
            // instead.
            if (!this.AutoSerialize)
                writer.WriteSerializableObject(this.ID);

            writer.WriteBoolean(_isDeleted);
            writer.WriteBoolean(_isNew);
        }
        protected override void OnSerializeField(SerializationWriter writer, FieldInfo fieldInfo, int fieldVersion)
        {
            if (typeof(IDataField).IsAssignableFrom(fieldInfo.FieldType)) // Must use open generics check.
                RecordObject.WriteDataField(writer, fieldInfo.FieldType, fieldInfo.GetValue(this));
            else if (fieldInfo.FieldType.IsGenericType && typeof(RecordObjectList<>).IsAssignableFrom(fieldInfo.FieldType.GetGenericTypeDefinition()))
                RecordObjectList<RecordObject>.Serialize(writer, (IRecordObjectList)fieldInfo.GetValue(this));
            else
                base.OnSerializeField(writer, fieldInfo, fieldVersion);
        }

        protected override void OnDeserialize(SerializationReader reader, object state)
        {
            base.OnDeserialize(reader, state);

            if (!this.AutoSerialize)
                this.ID = reader.ReadSerializableObject<StringDataField>(this);

            _isDeleted = reader.ReadBoolean();
            _isNew = reader.ReadBoolean();
        }
        protected override void OnDeserializeField(SerializationReader reader, FieldInfo fieldInfo, int fieldVersion)
        {
            if (typeof(IDataField).IsAssignableFrom(fieldInfo.FieldType)) // Must use open generics check.
                fieldInfo.SetValue(this, RecordObject.ReadDataField(reader, fieldInfo.FieldType, this));
            else if (fieldInfo.FieldType.IsGenericType && typeof(RecordObjectList<>).IsAssignableFrom(fieldInfo.FieldType.GetGenericTypeDefinition()))
            {
                object list = Activator.CreateInstance(fieldInfo.FieldType); // Set reference before deserialization.
                fieldInfo.SetValue(this, list);
                RecordObjectList<RecordObject>.Deserialize(reader, (IRecordObjectList)list);
            }
            else
                base.OnDeserializeField(reader, fieldInfo, fieldVersion);
        }

        /// <summary>
        /// RecordDataField&lt;&gt; types are written as abstract objects and all other data fields
        /// as concrete ones; ReadDataField must choose the same way for each type.
        /// </summary>
        private static void WriteDataField(SerializationWriter writer, Type type, object dataField)
        {
            if (type.IsGenericType && typeof(RecordDataField<>).IsAssignableFrom(type.GetGenericTypeDefinition()))
                writer.WriteSerializableAbstractObject((ISerializableEx)dataField);

            else
                writer.WriteSerializableObject((ISerializableEx)dataField);
        }
        /// <summary>
        /// Reading supports RecordDataField&lt;&gt; types and the seven listed concrete types; any
        /// other data field type throws, even though CreateDataField can build one.
        /// </summary>
        private static object ReadDataField(SerializationReader reader, Type type, object state)
        {
            if (type.IsGenericType && typeof(RecordDataField<>).IsAssignableFrom(type.GetGenericTypeDefinition()))
                return reader.ReadSerializableAbstractObject(state);

            if (type == typeof(StringDataField))
                return reader.ReadSerializableObject<StringDataField>(state);
            if (type == typeof(DateTimeDataField))
                return reader.ReadSerializableObject<DateTimeDataField>(state);
            if (type == typeof(IntegerDataField))
                return reader.ReadSerializableObject<IntegerDataField>(state);
            if (type == typeof(LongDataField))
                return reader.ReadSerializableObject<LongDataField>(state);
            if (type == typeof(DecimalDataField))
                return reader.ReadSerializableObject<DecimalDataField>(state);
            if (type == typeof(DoubleDataField))
                return reader.ReadSerializableObject<DoubleDataField>(state);
            if (type == typeof(BooleanDataField))
                return reader.ReadSerializableObject<BooleanDataField>(state);

            throw new ApplicationException("Unknown data field type: " + type.FullName);
        }

        /// <summary>
        /// Each field gets this record as owner; types outside the list need a public constructor
        /// taking that owner, or Activator throws.
        /// </summary>
        private object CreateDataField(Type type)
        {
            if (type == typeof(StringDataField))
                return new StringDataField(this);
            if (type == typeof(DateTimeDataField))
                return new DateTimeDataField(this);
            if (type == typeof(IntegerDataField))
                return new IntegerDataField(this);
            if (type == typeof(LongDataField))
                return new LongDataField(this);
            if (type == typeof(DecimalDataField))
                return new DecimalDataField(this);
            if (type == typeof(DoubleDataField))
                return new DoubleDataField(this);
            if (type == typeof(BooleanDataField))
                return new BooleanDataField(this);

            // If not a commont type, try using its constructor.
            return Activator.CreateInstance(type, this);
        }

        /// <summary>
        /// Forwards the interface callback to a protected virtual method so subclasses can react to
        /// value changes.
        /// </summary>
        void IDataFieldOwner.OnDataFieldValueChanged(IDataField field) { this.OnDataFieldValueChanged(field); }
        protected virtual void OnDataFieldValueChanged(IDataField field) { }
        #endregion

        #region Properties
        public bool IsDeleted
        {
            get { return _isDeleted; }
            set { _isDeleted = value; }
        }

        public bool IsNew
        {
            get { return _isNew; }
            set { _isNew = value; }
        }
        #endregion
    }

    /// <summary>
    /// Read-only to outside code except through the Add, Insert, RemoveAt, Remove and Clear
    /// members, which change the wrapped List through Items.
    /// </summary>
    public class RecordObjectList<TRecord> : System.Collections.ObjectModel.ReadOnlyCollection<TRecord>, ISerializableEx, IRecordObjectList
        where TRecord : RecordObject
    {
        #region Static
        /// <summary>
        /// Layout used for list fields inside a record: a count, then each item as an abstract
        /// object. It differs from the list-context layout of OnSerialize, so data written by one
        /// cannot be read by the other.
        /// </summary>
        internal static void Serialize(SerializationWriter writer, IRecordObjectList list)
        {
            writer.WritePositiveInteger(list.Count);
            foreach (RecordObject item in list.Items)
                writer.WriteSerializableAbstractObject(item);
        }
        internal static void Deserialize(SerializationReader reader, IRecordObjectList list)
        {
            // Each item read is added through IRecordObjectList.Add, which casts it to TRecord, so
            // an item of another record type throws InvalidCastException.
            int count = reader.ReadPositiveInteger();
            for (int index = 0; index < count; index++)
                list.Add(reader.ReadSerializableAbstractObject<RecordObject>());
        }
        #endregion Static

        public RecordObjectList() : base(new List<TRecord>()) { }

        #region Methods
        public void Add(TRecord record) { this.Items.Add(record); }
        public void Insert(int index, TRecord record) { this.Items.Insert(index, record); }
        public void RemoveAt(int index) { this.Items.RemoveAt(index); }
        public bool Remove(TRecord record) { return this.Items.Remove(record); }
        public void Clear() { this.Items.Clear(); }
        #endregion Methods

        #region CustomSerialization
        void ISerializableEx.Deserialize(SerializationReader reader, object state) { this.OnDeserialize(reader); }
        void ISerializableEx.Serialize(SerializationWriter writer, object state) { this.OnSerialize(writer); }

        /// <summary>
        /// Writes items as concrete TRecord objects inside list and item contexts; OnDeserialize
        /// must open and close the same contexts in the same order.
        /// </summary>
        protected virtual void OnSerialize(SerializationWriter writer)
        {
            writer.BeginListContext(null, this.Count);
            foreach (TRecord record in this)
            {
                writer.BeginListItemContext();
                writer.WriteSerializableObject(record);
                writer.EndListItemContext();
            }
            writer.EndListContext();
        }
        protected virtual void OnDeserialize(SerializationReader reader)
        {
            int count = 0;
            reader.BeginListContext(null, ref count);
            // Runs count times; a count of zero reads no items.
            for (int index = 1; index <= count; index++) // NOTE: Non-zero based.
            {
                reader.BeginListItemContext();
                this.Add(reader.ReadSerializableObject<TRecord>()); // NOTE: Direct to items, not thru the virtual method.
                reader.EndListItemContext();
            }
            reader.EndListContext();
        }
        #endregion CustomSerialization

        #region Interface IRecordObjectList
        int IRecordObjectList.Count { get { return this.Count; } }
        /// <summary>
        /// The constructor always wraps a List of TRecord, which implements the non-generic IList,
        /// so the cast holds.
        /// </summary>
        System.Collections.IList IRecordObjectList.Items { get { return (System.Collections.IList)this.Items; } }
        void IRecordObjectList.Add(RecordObject item) { this.Add((TRecord)item); }
        #endregion Interface IRecordObjectList
    }

    [System.Serializable]
    public class VersionNewerThanExpectedException : ELBEFEN.Dravimex.Coms.Serialization.SerializableException
    {
        /// <summary>
        /// The message names the full type name of the object whose stored version was too new.
        /// </summary>
        private static string GetMessage(Type deserializedType)
        {
            return String.Format("The version of the object of type '{0}' being deserialized is newer than expected.", deserializedType.FullName);
        }

        protected VersionNewerThanExpectedException() { }
        public VersionNewerThanExpectedException(Type deserializedType) : base(GetMessage(deserializedType)) { }
    }
}
