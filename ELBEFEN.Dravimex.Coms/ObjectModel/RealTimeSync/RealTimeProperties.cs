using System;
using System.Threading;
using ELBEFEN.Dravimex.Coms.Serialization;

namespace ELBEFEN.Dravimex.Coms.ObjectModel.RealTimeSync
{
    /// <summary>
    /// Represents a property within a <see cref="RealTimeObject"/>.
    /// </summary>
    public abstract class RealTimeProperty
    {
        private RealTimeObject _object;
        private int _id;

        /// <summary>
        /// Gets the value of this property.
        /// </summary>
        /// <param name="isNull">The flag indicating that the value is null.</param>
        /// <returns></returns>
        public abstract object GetValue(out bool isNull);

        /// <summary>
        /// Sets the value of this property.
        /// </summary>
        /// <param name="value">The value.</param>
        public abstract void SetValue(object value);

        /// <summary>
        /// Gets a value indicating whether the underlying value is null.
        /// </summary>
        public abstract bool IsNull { get; }

        /// <summary>
        /// Serializes the state of the property.
        /// </summary>
        /// <param name="writer">The writer.</param>
        /// <param name="state">The state.</param>
        protected internal abstract void SerializeState(SerializationWriter writer, PropertyState state);

        /// <summary>
        /// Deserializes the state of the property.
        /// </summary>
        /// <param name="reader">The reader.</param>
        protected internal abstract PropertyState DeserializeState(SerializationReader reader);

        /// <summary>
        /// Gets the state of the property.
        /// </summary>
        /// <returns></returns>
        protected internal abstract PropertyState GetState();

        /// <summary>
        /// Sets the state of the property.
        /// </summary>
        /// <param name="state">The state.</param>
        protected internal abstract void SetState(PropertyState state);

        internal RealTimeProperty() { }

        #region Initialization

        /// <summary>
        /// Gets the property ID of this value within the owning <see cref="RealTimeObject"/>.
        /// </summary>
        public int PropertyID { get { return _id; } }

        internal void SetOwner(RealTimeObject owner, int id)
        {
            // A property belongs to one object for life; a second owner, even the same one,
            // throws.
            if (Interlocked.CompareExchange(ref _object, owner, null) != null)
                throw new InvalidOperationException("The property has already been assigned to an object.");
            _id = id;
        }

        /// <summary>
        /// Gets the owner object of this property.
        /// </summary>
        public RealTimeObject Object { get { return _object; } }

        /// <summary>
        /// Gets the <see cref="RealTimeDomain"/> of this property.
        /// </summary>
        public RealTimeDomain Domain { get { return _object == null ? null : _object.Domain; } }

        /// <summary>
        /// Gets the <see cref="RealTimeHost"/> if the object's domain is actually a <see cref="RealTimeHost"/>.
        /// </summary>
        protected RealTimeHost HostDomain { get { return Domain as RealTimeHost; } }

        /// <summary>
        /// Gets the <see cref="RealTimeClient"/> if the object's domain is actually a <see cref="RealTimeClient"/>.
        /// </summary>
        protected RealTimeClient ClientDomain { get { return Domain as RealTimeClient; } }

        /// <summary>
        /// Gets the value of this property.
        /// </summary>
        public object GetValue()
        {
            bool isNull;
            return GetValue(out isNull);
        }

        #endregion Initialization

        #region Value Access

        /// <summary>
        /// Allows a thread to enter a read lock on this property.
        /// NOTE: It is recommended to use <code>using (EnterReadLock())</code> so the lock doesn't stick around longer than needed.
        /// </summary>
        protected IDisposable EnterReadLock() { return _object.EnterReadLock(); }

        /// <summary>
        /// Allows a thread to enter an upgradeable read lock on this property.
        /// NOTE: It is recommended to use <code>using (EnterUpgradeableReadLock())</code> so the lock doesn't stick around longer than needed.
        /// </summary>
        protected ReaderWriterLock.IUpgradeableReadLockContext EnterUpgradeableReadLock() { return _object.EnterUpgradeableReadLock(); }

        /// <summary>
        /// Allows a thread to enter a write lock on this property.
        /// NOTE: It is recommended to use <code>using (EnterWriteLock())</code> so the lock doesn't stick around longer than needed.
        /// </summary>
        protected IDisposable EnterWriteLock() { return _object.EnterWriteLock(); }

        /// <summary>
        /// Called by derivations to signal that the property value has changed.
        /// </summary>
        protected internal void OnPropertyChanged()
        {
            // Before the property has an owner nothing is queued or signalled.
            if (_object != null)
            {
                RealTimeHost host = HostDomain;
                // Only the host queues change transactions; a client just raises the change
                // signal.
                if (host != null)
                    host.EnqueueTransaction(new PropertyChangeTransaction(GetState()));
                _object.ObjectChanged();
            }
        }

        /// <summary>
        /// Called when the owner is being registering with a host to provide the property with the opportunity to make
        /// sure all children are registered.
        /// </summary>
        /// <param name="host">The host.</param>
        protected internal virtual void OnOwnerRegisteringWithHost(RealTimeHost host) { }

        /// <summary>
        /// Contains the state of a property.
        /// </summary>
        public abstract class PropertyState
        {
            public readonly RealTimeProperty Property;

            protected PropertyState(RealTimeProperty property) { Property = property; }
        }

        #endregion Value Access
    }

    /// <summary>
    /// Represents an <see cref="RealTimeObject"/> within another object.
    /// </summary>
    /// <typeparam name="T">The type of object to take a reference to.</typeparam>
    public class ObjectProperty<T> : RealTimeProperty where T : RealTimeObject
    {
        private T _value;

        /// <summary>
        /// Gets or sets the object reference.
        /// </summary>
        public T Value
        {
            get
            {
                using (EnterReadLock())
                    return _value;
            }
            set
            {
                using (ReaderWriterLock.IUpgradeableReadLockContext lockContext = EnterUpgradeableReadLock())
                {
                    if (value != null)
                    {
                        // A value with no host is registered with the owner's host, which needs
                        // the write lock before the domain is changed.
                        if (value.HostDomain == null && Object.HostDomain != null)
                        {
                            lockContext.UpgradeToWriteLock();
                            Object.HostDomain.RegisterObject(value);
                        }
                        else if (Object.HostDomain != null && value.HostDomain != Object.HostDomain)
                            throw new InvalidOperationException("The property owner and assigned property value object are not in the same host domain.");
                    }
                    // Reference equality means setting the same instance again sends no change.
                    if (!ReferenceEquals(value, _value))
                    {
                        lockContext.UpgradeToWriteLock();
                        // Back-references are moved from the old value to the new one around the
                        // change, so the referrer lists track the current value.
                        RemoveValueHooks();
                        _value = value;
                        OnPropertyChanged();
                        AddValueHooks();
                    }
                }
            }
        }

        private void RemoveValueHooks() { if (_value != null) _value.RemoveReference(Object); }
        private void AddValueHooks() { if (_value != null) _value.AddReference(Object); }

        protected internal override void OnOwnerRegisteringWithHost(RealTimeHost host)
        {
            base.OnOwnerRegisteringWithHost(host);
            if (_value != null)
            {
                // A referenced object with no host is pulled into the owner's host, so a whole
                // graph of objects is registered from its root.
                if (_value.HostDomain == null)
                    host.RegisterObject(_value);
                else if (_value.HostDomain != host)
                    throw new InvalidOperationException("The property owner and assigned property value object are not in the same host domain.");
            }
        }

        #region Object Value Access

        /// <summary>
        /// Gets the value of this property.
        /// </summary>
        /// <param name="isNull">The flag indicating that the value is null.</param>
        /// <returns></returns>
        public override object GetValue(out bool isNull)
        {
            T value = Value;
            isNull = (value == null);
            return value;
        }

        /// <summary>
        /// Sets the value of this property.
        /// </summary>
        /// <param name="value">The value.</param>
        public override void SetValue(object value)
        {
            // DBNull is treated as null, so a value read from a database clears the reference.
            if (value == null || value == DBNull.Value)
                Value = default(T);
            else
                Value = (T)value;
        }

        /// <summary>
        /// Gets a value indicating whether the underlying value is null.
        /// </summary>
        public override bool IsNull { get { return Value == null; } }

        #endregion Object Value Access

        #region Serialization

        protected internal override PropertyState GetState() { return new ObjectPropertyState(this, _value); }

        protected internal override void SetState(PropertyState state)
        {
            // Rebinding the reference from an id keeps the back-reference lists correct on the
            // receiving side.
            RemoveValueHooks();
            _value = (T)Domain.InternalGetObject(((ObjectPropertyState)state).ObjectValueID);
            AddValueHooks();
        }

        protected internal override void SerializeState(SerializationWriter writer, PropertyState state) { writer.WritePositiveInteger(((ObjectPropertyState)state).ObjectValueID); }
        protected internal override PropertyState DeserializeState(SerializationReader reader) { return new ObjectPropertyState(this, reader.ReadPositiveInteger()); }

        #endregion Serialization

        /// <summary>
        /// Contains a serialized ObjectProperty.
        /// </summary>
        public class ObjectPropertyState : PropertyState
        {
            public readonly int ObjectValueID;

            public ObjectPropertyState(ObjectProperty<T> property, T objectValue) : base(property)
            {
                // A null reference leaves the id at its default of 0, which is what is serialized
                // for a missing value.
                if (objectValue != null)
                    ObjectValueID = objectValue.ID;
            }

            public ObjectPropertyState(ObjectProperty<T> property, int objectValueId) : base(property) { ObjectValueID = objectValueId; }
        }
    }

    /// <summary>
    /// Represents a value within an <see cref="RealTimeObject"/>
    /// </summary>
    public abstract class GenericProperty<T> : RealTimeProperty
    {
        private GenericValue _internalValue;

        protected GenericProperty() { }
        /// <summary>
        /// Gets the value to provide when the null value is reported.
        /// </summary>
        protected abstract T NullValue { get; }
        /// <summary>
        /// Converts the value to the generic type.  Calls <see cref="GenericProperty&lt;T&gt;.ConvertValue"/> for unknown
        /// types and throws an exception if the value is unconvertable.
        /// </summary>
        /// <param name="value">The value.</param>
        /// <returns></returns>
        protected abstract GenericValue ConvertValue(object value);
        /// <summary>
        /// Serializes the value.
        /// </summary>
        protected abstract void SerializeValue(SerializationWriter writer, T value);
        /// <summary>
        /// Deserializes the value.
        /// </summary>
        protected abstract T DeserializeValue(SerializationReader reader);

        /// <summary>
        /// Gets or sets the property value.
        /// </summary>
        public T Value
        {
            get
            {
                using (EnterReadLock())
                {
                    if (_internalValue.IsNull)
                        return NullValue;
                    return _internalValue.Value;
                }
            }
            // This calls the typed ConvertValue overload, so a type's own rule, such as empty text
            // becoming null, applies to the setter too.
            set { SetInternalValue(ConvertValue(value)); }
        }

        /// <summary>
        /// The default comparer is cached once for each closed generic type.
        /// </summary>
        private readonly static System.Collections.Generic.EqualityComparer<T> EqualityComparer = System.Collections.Generic.EqualityComparer<T>.Default;
        private void SetInternalValue(GenericValue newValue)
        {
            using (ReaderWriterLock.IUpgradeableReadLockContext lockContext = EnterUpgradeableReadLock())
            {
                // Equal values send no change, and a null is only ever equal to another null.
                if (!ValuesEqual(_internalValue, newValue))
                {
                    // The upgradeable read lock lets the compare run without blocking readers,
                    // taking the write lock only when the value really changes.
                    lockContext.UpgradeToWriteLock();
                    _internalValue = newValue;
                    OnPropertyChanged();
                }
            }
        }

        private bool ValuesEqual(GenericValue value1, GenericValue value2)
        {
            if (value1.IsNull && value2.IsNull)
                return true;
            if (value1.IsNull || value2.IsNull)
                return false;
            return EqualityComparer.Equals(value1.Value, value2.Value);
        }

        #region Object Value Access

        /// <summary>
        /// Gets the value of this property.
        /// </summary>
        /// <param name="isNull">The flag indicating that the value is null.</param>
        /// <returns></returns>
        public override object GetValue(out bool isNull)
        {
            using (EnterReadLock())
            {
                isNull = _internalValue.IsNull;
                // For a null value this returns the default of T, so callers must check isNull.
                return _internalValue.Value;
            }
        }

        /// <summary>
        /// Sets the value of this property.
        /// </summary>
        /// <param name="value">The value.</param>
        public override void SetValue(object value)
        {
            if (value == null || value == DBNull.Value)
                SetInternalValue(GenericValue.Null);
            else
                SetInternalValue(ConvertValue(value));
        }

        /// <summary>
        /// Gets a value indicating whether the underlying value is null.
        /// </summary>
        public override bool IsNull { get { using (EnterReadLock()) return _internalValue.IsNull; } }

        #endregion Object Value Access

        #region Serialization

        protected internal override PropertyState GetState()
        {
            return new GenericPropertyState(this, _internalValue);
        }

        protected internal override void SetState(PropertyState state)
        {
            GenericPropertyState genericState = (GenericPropertyState)state;
            // Applied state is set directly and does not raise OnPropertyChanged, so received
            // changes are not sent back out.
            _internalValue = genericState.Value;
        }

        protected internal override void SerializeState(SerializationWriter writer, PropertyState state)
        {
            GenericPropertyState genericState = (GenericPropertyState)state;
            // A leading flag marks null, and no value bytes follow when it is set.
            writer.WriteBoolean(genericState.Value.IsNull);
            if (!genericState.Value.IsNull)
                SerializeValue(writer, genericState.Value.Value);
        }

        protected internal override PropertyState DeserializeState(SerializationReader reader)
        {
            GenericValue value = GenericValue.Null;
            if (!reader.ReadBoolean())
                value = new GenericValue(DeserializeValue(reader));
            return new GenericPropertyState(this, value);
        }

        #endregion Serialization

        /// <summary>
        /// Converts the generic type to the convertable value.
        /// </summary>
        /// <param name="value">The value.</param>
        /// <returns></returns>
        protected virtual GenericValue ConvertValue(T value)
        {
            return new GenericValue(value);
        }

        /// <summary>
        /// Contains a serialized GenericProperty.
        /// </summary>
        public class GenericPropertyState : PropertyState
        {
            public readonly GenericValue Value;

            public GenericPropertyState(GenericProperty<T> property, GenericValue value) : base(property) { Value = value; }
        }

        /// <summary>
        /// Represents a optional value, i.e. a value that can be null.
        /// </summary>
        public struct GenericValue
        {
            /// <summary>
            /// Represents a value that is flagged <b>IsNull</b>.
            /// </summary>
            public static readonly GenericValue Null = new GenericValue();

            private bool _hasValue;
            public readonly T Value;

            public GenericValue(T value)
            {
                _hasValue = true;
                Value = value;
            }

            /// <summary>
            /// A default instance has _hasValue false, so default(GenericValue) is the same as
            /// Null.
            /// </summary>
            public bool IsNull { get { return !_hasValue; } }
        }
    }

    /// <summary>
    /// Represents a string value within an <see cref="RealTimeObject"/>.
    /// </summary>
    public class StringProperty : GenericProperty<string>
    {
        public StringProperty() { }

        protected override void SerializeValue(SerializationWriter writer, string value) { writer.WriteString(value); }
        protected override string DeserializeValue(SerializationReader reader) { return reader.ReadString(); }

        protected override string NullValue { get { return String.Empty; } }

        protected override GenericValue ConvertValue(string value)
        {
            // Empty text is stored as null, so "" and null look the same on the wire and both read
            // back as an empty string.
            if (String.IsNullOrEmpty(value))
                return GenericValue.Null;
            return new GenericValue(value);
        }

        protected override GenericValue ConvertValue(object value)
        {
            if (value is string)
                return ConvertValue((string)value);
            // Other types are stored through their text form.
            return ConvertValue(value.ToString());
        }
    }

    /// <summary>
    /// Represents an integer value within an <see cref="RealTimeObject"/>.
    /// </summary>
    public class IntegerProperty : GenericProperty<int>
    {
        public IntegerProperty() { }

        protected override void SerializeValue(SerializationWriter writer, int value) { writer.WriteInteger(value); }
        protected override int DeserializeValue(SerializationReader reader) { return reader.ReadInteger(); }

        protected override int NullValue { get { return default(int); } }

        protected override GenericValue ConvertValue(object value)
        {
            if (value is int)
                return new GenericValue((int)value);
            if (value is string)
            {
                // Empty text becomes null; any other text must parse as an int, or Parse throws.
                if (value.ToString().Length == 0)
                    return GenericValue.Null;
                return new GenericValue(Int32.Parse(value.ToString()));
            }
            return new GenericValue(Convert.ToInt32(value));
        }
    }

    /// <summary>
    /// Represents a date/time value within an <see cref="RealTimeObject"/>.
    /// </summary>
    public class DateTimeProperty : GenericProperty<DateTime>
    {
        public DateTimeProperty() { }

        protected override void SerializeValue(SerializationWriter writer, DateTime value) { writer.WriteDateTime(value); }
        protected override DateTime DeserializeValue(SerializationReader reader) { return reader.ReadDateTime(); }

        protected override DateTime NullValue { get { return DateTime.MinValue; } }

        protected override GenericValue ConvertValue(DateTime value)
        {
            // DateTime.MinValue is stored as null, so it cannot be kept as a real value.
            if (value == DateTime.MinValue)
                return GenericValue.Null;
            return new GenericValue(value);
        }

        protected override GenericValue ConvertValue(object value)
        {
            if (value is DateTime)
                return ConvertValue((DateTime)value);
            else if (value is String)
            {
                if (value.ToString().Length == 0)
                    return GenericValue.Null;
                return ConvertValue(DateTime.Parse(value.ToString()));
            }
            else if (value is long)
            {
                // A long is read as the DateTime.ToBinary format.
                return ConvertValue(DateTime.FromBinary((long)value));
            }
            throw new InvalidCastException();
        }
    }

    /// <summary>
    /// Represents a unique ID value within an <see cref="RealTimeObject"/>.
    /// </summary>
    public class UIDProperty : GenericProperty<DataObjects.UID>
    {
        public UIDProperty() { }

        protected override void SerializeValue(SerializationWriter writer, DataObjects.UID value) { writer.WriteUID(value); }
        protected override DataObjects.UID DeserializeValue(SerializationReader reader) { return reader.ReadUID(); }

        protected override DataObjects.UID NullValue { get { return DataObjects.UID.Empty; } }

        protected override GenericValue ConvertValue(DataObjects.UID value)
        {
            // UID.Empty is stored as null, matching NullValue.
            if (value == DataObjects.UID.Empty)
                return GenericValue.Null;
            return new GenericValue(value);
        }

        protected override GenericValue ConvertValue(object value)
        {
            if (value is DataObjects.UID)
                return ConvertValue((DataObjects.UID)value);
            else if (value is Guid)
            {
                return ConvertValue(DataObjects.UID.Create((Guid)value));
            }
            else if (value is String)
            {
                if (value.ToString().Length == 0)
                    return GenericValue.Null;
                return ConvertValue(DataObjects.UID.Parse(value.ToString()));
            }
            else if (value is byte[])
            {
                return ConvertValue(DataObjects.UID.Create((byte[])value));
            }
            throw new InvalidCastException();
        }
    }

    /// <summary>
    /// Represents boolean value within an <see cref="RealTimeObject"/>.
    /// </summary>
    public class BooleanProperty : GenericProperty<bool>
    {
        public BooleanProperty() { }

        protected override void SerializeValue(SerializationWriter writer, bool value) { writer.WriteBoolean(value); }
        protected override bool DeserializeValue(SerializationReader reader) { return reader.ReadBoolean(); }

        protected override bool NullValue { get { return default(bool); } }

        protected override GenericValue ConvertValue(object value)
        {
            if (value is bool)
                return new GenericValue((bool)value);
            else if (value is string)
            {
                if (value.ToString().Length == 0)
                    return GenericValue.Null;
                return new GenericValue(Boolean.Parse(value.ToString()));
            }
            throw new InvalidCastException();
        }
    }

    /// <summary>
    /// Represents an enum value within an <see cref="RealTimeObject"/>
    /// </summary>
    /// <typeparam name="TEnum">The type of enum.</typeparam>
    public class EnumProperty<TEnum> : GenericProperty<TEnum>
    {
        public EnumProperty()
        {
            // Generic constraints cannot require an enum here, so the check happens at
            // construction.
            if (!typeof(TEnum).IsEnum)
                throw new InvalidOperationException("Type is not an enum.");
        }

        protected override void SerializeValue(SerializationWriter writer, TEnum value) { writer.WriteEnumValue(value); }
        protected override TEnum DeserializeValue(SerializationReader reader) { return reader.ReadEnumValue<TEnum>(); }

        protected override TEnum NullValue { get { return default(TEnum); } }

        protected override GenericValue ConvertValue(object value)
        {
            if (value is TEnum)
                return new GenericValue((TEnum)value);
            else if (value is String)
            {
                if (value.ToString().Length == 0)
                    return GenericValue.Null;
                // Enum names are matched without regard to case.
                return new GenericValue((TEnum)Enum.Parse(typeof(TEnum), value.ToString(), true));
            }
            throw new InvalidCastException();
        }
    }
}
