/*
 * Value, SetNull and SetValueFromObject all change the field only through paths that compare with
 * the current state, so the owner hears of a change only when the null state or the value really
 * differs. Serialization writes the null flag and lets the subclass write the value. Deserialize
 * restores the owner from state and sets the fields directly, without raising a change.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using ELBEFEN.Dravimex.Coms.Serialization;

namespace ELBEFEN.Dravimex.Coms.ObjectModel
{
    /// <summary>
    /// A typed field of an <see cref="IDataFieldOwner" /> that keeps its null state apart from its
    /// value and tells the owner when either changes. Written as [bool isNull][value]. Readers make
    /// fields without running a constructor, so the owner comes from the state argument.
    /// </summary>
    public abstract class GenericDataField<T> : IDataField, ISerializableEx
    {
        private IDataFieldOwner _owner;
        private T _value;
        /// <summary>
        /// A new field is null, so Value returns DefaultValue until it is first set.
        /// </summary>
        private bool _isNull = true;

        protected GenericDataField(IDataFieldOwner owner)
        {
            _owner = owner;
        }

        protected abstract T DefaultValue { get; }
        protected abstract void SerializeValue(SerializationWriter writer, T value);
        protected abstract T DeserializeValue(SerializationReader reader);

        protected virtual bool ValuesEqual(T value1, T value2)
        {
            return EqualityComparer<T>.Default.Equals(value1, value2);
        }

        public T Value
        {
            // A null field yields the subclass's DefaultValue, not default(T).
            get { return _isNull ? this.DefaultValue : _value; }
            set
            {
                bool isNull = value == null;
                // Setting the value a field already has returns early with no notification:
                // assigning 5 to a field holding 5 changes nothing. For value types, isNull is
                // always false here.
                if (isNull == _isNull && (isNull || this.ValuesEqual(_value, value)))
                    return;

                // A null field stores default(T), so the earlier value does not stay behind.
                _value = isNull ? default(T) : value;
                _isNull = isNull;
                this.OnValueChanged();
            }
        }

        public bool IsNull
        {
            get { return _isNull; }
        }

        public void SetNull()
        {
            if (_isNull)
                return;

            _value = default(T);
            _isNull = true;
            this.OnValueChanged();
        }

        public void SetValueFromObject(object value)
        {
            // DBNull counts as null, and other types are converted with the invariant culture, so
            // the string "1.5" becomes the double 1.5 whatever the thread's culture.
            if (value == null || value is DBNull)
                this.SetNull();
            else if (value is T)
                this.Value = (T)value;
            else
                this.Value = (T)Convert.ChangeType(value, typeof(T), CultureInfo.InvariantCulture);
        }

        object IDataField.Value
        {
            // Seen as an object, a null field gives null rather than DefaultValue.
            get { return _isNull ? null : (object)_value; }
            set { this.SetValueFromObject(value); }
        }

        private void OnValueChanged()
        {
            if (_owner != null)
                _owner.OnDataFieldValueChanged(this);
        }

        void ISerializableEx.Serialize(SerializationWriter writer, object state)
        {
            writer.WriteBoolean(_isNull);
            if (!_isNull)
                this.SerializeValue(writer, _value);
        }

        void ISerializableEx.Deserialize(SerializationReader reader, object state)
        {
            // The owner comes from state, and no change is raised while reading.
            _owner = state as IDataFieldOwner;
            _isNull = reader.ReadBoolean();
            _value = _isNull ? default(T) : this.DeserializeValue(reader);
        }
    }
}
