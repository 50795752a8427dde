using System.Threading;

/// <summary>
/// A thread safe boolean value that can be used
/// to replace "bool" in cases where multiple threads are used.
/// </summary>
internal struct TSBool
{
    #region Operators

    /// <summary>
    /// Together with operator false, lets a TSBool be used directly in if and &amp;&amp; or ||
    /// expressions.
    /// </summary>
    public static bool operator true(TSBool value)
    {
        return value.Value;
    }

    public static bool operator false(TSBool value)
    {
        return !value;
    }

    public static bool operator ==(TSBool value1, TSBool value2)
    {
        return value1.Value == value2.Value;
    }

    public static bool operator !=(TSBool value1, TSBool value2)
    {
        return value1.Value != value2.Value;
    }

    public static bool operator ==(TSBool value1, bool value2)
    {
        return value1.Value == value2;
    }

    public static bool operator !=(TSBool value1, bool value2)
    {
        return value1.Value != value2;
    }

    public static bool operator ==(bool value1, TSBool value2)
    {
        return value1 == value2.Value;
    }

    public static bool operator !=(bool value1, TSBool value2)
    {
        return value1 != value2.Value;
    }

    public static bool operator !(TSBool value)
    {
        return !value.Value;
    }

    public static implicit operator bool(TSBool value)
    {
        return value.Value;
    }
    #endregion

    /// <summary>
    /// Stored as an int because the Interlocked methods do not take bool.
    /// </summary>
    private int _value; // 0 = false; 1 = true

    private static int GetInternalValue(bool value)
    {
        return value ? 1 : 0;
    }

    public TSBool(bool value)
    {
        if (value)
            _value = 1;
        else
            _value = 0;
    }

    public bool Value
    {
        get
        {
            // A plain read; only writes and ToggleValue are atomic, so a read followed by a write
            // is not one atomic step.
            return _value == 1;
        }
        set
        {
            // This does not prevent some other thread
            // from altering the value in between.
            Interlocked.Exchange(ref _value, GetInternalValue(value));
        }
    }

    public bool IsTrue
    {
        get
        {
            return this.Value;
        }
    }

    /// <summary>
    /// Atomically post a new value to the variable before checking/returning the
    /// old value. This is useful if you want to do something once only.
    /// </summary>
    /// <param name="newValue">The value to set.</param>
    /// <returns>Returns true if the value was previously the opposite of newValue and was changed, false otherwise.</returns>
    public bool ToggleValue(bool newValue)
    {
        // For example ToggleValue(true) swaps 0 for 1 and returns true only for the single caller
        // that saw 0.
        int compareVal = GetInternalValue(!newValue);
        int postValue = GetInternalValue(newValue);

        // Works on this struct's own field, so a copy of the struct made by assignment or passing
        // by value toggles separately from the original.
        if (Interlocked.CompareExchange(ref _value, postValue, compareVal) == compareVal)
            return true;
        else
            return false;
    }

    public override bool Equals(object obj)
    {
        if (obj is TSBool)
            return this == (TSBool)obj;

        if (obj is bool)
            return this.Value == (bool)obj;

        return false;
    }

    /// <summary>
    /// Equal values give equal hash codes, matching the == operator.
    /// </summary>
    public override int GetHashCode()
    {
        return this.Value.GetHashCode();
    }

    public override string ToString()
    {
        return Value.ToString();
    }
}
