using System;
using System.Linq;
using System.Threading;

namespace ELBEFEN.Dravimex.Win32
{
    /// <summary>
    /// A thread-safe multi-thread exchange mechanism of a Boolean value.
    /// </summary>
    internal struct TSBool
    {
        /// <summary>
        /// Internal representation of true.
        /// </summary>
        private const int TrueValue = 1;

        /// <summary>
        /// Internal representation of false.
        /// </summary>
        private const int FalseValue = 0;

        /// <summary>
        /// The internal value.
        /// </summary>
        private int _value;

        #region Operators

        /// <summary>
        /// Assigns the true operator to be the internal value.
        /// </summary>
        public static bool operator true(TSBool value)
        {
            // Return whether value is true
            return value.Value;
        }

        /// <summary>
        /// Assigns the false operator to the opposite of the internal value.
        /// </summary>
        public static bool operator false(TSBool value)
        {
            // Return not value
            return !value;
        }

        /// <summary>
        /// Supports comparing a TSBool instance to another TSbool instance. 
        /// </summary>
        public static bool operator ==(TSBool value1, TSBool value2)
        {
            // Return whether internal values are equal
            return value1.Value == value2.Value;
        }

        /// <summary>
        /// Supports comparing a TSBool instance to another boolean. 
        /// </summary>
        public static bool operator ==(TSBool value1, Boolean value2)
        {
            // Return whether internal value equals other boolean.
            return value1.Value == value2;
        }

        /// <summary>
        /// Supports comparing a TSBool instance to another TSBool instance.
        /// </summary>
        public static bool operator !=(TSBool value1, TSBool value2)
        {
            // Return whether not equal
            return !(value1.Value == value2.Value);
        }

        /// <summary>
        /// Supports comparing a TSBool instance to another boolean.
        /// </summary>
        public static bool operator !=(TSBool value1, Boolean value2)
        {
            // Return whether not equal
            return !(value1.Value == value2);
        }


        /// <summary>
        /// Supports comparing a TSBool instance to another boolean
        /// </summary>
        public static bool operator ==(Boolean value1, TSBool value2)
        {
            // Return whether equal
            return value1 == (Boolean)value2.Value;
        }

        /// <summary>
        /// Supports comparing a TSBool instance to another boolean.
        /// </summary>
        public static bool operator !=(Boolean value1, TSBool value2)
        {
            // Return whether not equal
            return !(value1 == (Boolean)value2.Value);
        }


        /// <summary>
        /// Supports not comparing a TSBool instance.
        /// </summary>
        public static bool operator !(TSBool value)
        {
            // Return not state
            return !value.Value;
        }

        /// <summary>
        /// Supports conversion from a TSBool to a Boolean value 
        /// </summary>
        public static implicit operator bool(TSBool value)
        {
            // Return internal state
            return value.Value;
        }

        #endregion

        #region Static assets 

        /// <summary>
        /// Returns an internal value of the passed boolean value
        /// </summary>
        private static int GetInternalValue(bool value)
        {
            return value ? TrueValue : FalseValue;
        }
        #endregion

        #region Instance logic

        /// <summary>
        /// Instantiates the TSBool object based on the passed value.
        /// </summary>
        public TSBool(bool value)
        {
            // Only the values 0 and 1 are ever stored. The default struct starts at 0, which reads
            // as false.
            _value = value ? TrueValue : FalseValue;
        }

        /// <summary>
        /// Gets or sets the internal boolean value.
        /// </summary>
        public bool Value
        {
            get 
            {
                // This is a plain read with no barrier, so a value another thread just wrote may
                // not be seen at once.
                return _value == TrueValue;
            }
            set
            {
                // Update atomically 
                Interlocked.Exchange(ref _value, GetInternalValue(value));
            }
        }

        /// <summary>
        /// Accesses as a Boolean value.
        /// </summary>
        public bool IsTrue { get { return this.Value; } }

        /// <summary>
        /// Toggles the current Value to return the newValue and then assign the
        /// opposite of the returned value.
        /// </summary>
        public bool ToggleValue(bool newValue)
        {
            // Interlocked compare exchange to desired value
            int oldValue = GetInternalValue(!newValue);
            // The swap happens only when the current value is the opposite of newValue. The method
            // returns true when it changed the value, and false when the value already equalled
            // newValue.
            int origValue = Interlocked.CompareExchange(ref _value, GetInternalValue(newValue), oldValue);

            // Return if it was persisted at original state
            return origValue == oldValue;
        }

        #endregion

        #region Overrides

        /// <summary>
        /// Equality is by logical value, so a TSBool equals a bool with the same value.
        /// </summary>
        public override bool Equals(object obj)
        {
            if (obj is TSBool)
                return this == (TSBool)obj;

            if (obj is Boolean)
                return this.Value == (bool)obj;

            return false;
        }

        /// <summary>
        /// The hash code matches Equals: it is the hash of the current value. It changes when the
        /// value changes, so an instance should not be used as a dictionary key while it is being
        /// mutated.
        /// </summary>
        public override int GetHashCode()
        {
            return this.Value.GetHashCode();
        }

        public override string ToString()
        {
            return this.Value.ToString();
        }

        #endregion
    }
}
