using System;
using System.Threading;

/// <summary>
/// Thread Safe Boolean struct.
/// </summary>
internal struct TSBool
{
    #region fields

    private int _value;

    #endregion

    #region Instance Properties

    /// <summary>
    /// Returns the current value.
    /// </summary>
    public bool Value
    {
        // A plain read with no barrier, so a reader can briefly see an older value than the one
        // just written by Interlocked.
        get { return _value == 1; }
        set
        {
            Interlocked.Exchange(ref _value, GetInternalValue(value));
        }
    }

    /// <summary>
    /// Returns the current value.
    /// </summary>
    public bool IsTrue
    {
        get { return Value; }
    }

    #endregion

    #region Instance Methods

    /// <summary>
    /// Toggles the value of the Boolean to be the specified new value.
    /// Basically, if the current value is not 
    /// the newValue, then this method will set it to that value and return 
    /// true.  Otherwise, no value is set and false is returned because the
    /// value was already what was expected.
    /// </summary>
    public bool ToggleValue(bool newValue)
    {
        // The swap happens only if the current value is the opposite of newValue. Of several
        // threads racing to set the same value, exactly one gets true.
        int oldInt = GetInternalValue(!newValue);
        int newInt = GetInternalValue(newValue);
        return Interlocked.CompareExchange(ref _value, newInt, oldInt) == oldInt;
    }

    #endregion

    #region Public Operators

    /// <summary>
    /// Together with operator false, this lets the struct be used directly in if and with
    /// &amp;&amp; and ||.
    /// </summary>
    public static bool operator true(TSBool value)
    {
        return value.Value;
    }

    public static bool operator false(TSBool value)
    {
        // This goes through the implicit bool conversion, so it is the same as !value.Value.
        return !value;
    }

    /// <summary>
    /// This compares values only. Being a struct, each argument is a copy, so it cannot tell
    /// whether two variables share the same flag.
    /// </summary>
    public static bool operator ==(TSBool value1, TSBool value2)
    {
        return (value1.Value == value2.Value);
    }

    public static bool operator !=(TSBool value1, TSBool value2)
    {
        return (value1.Value != value2.Value);
    }

    public static bool operator ==(TSBool value1, bool value2)
    {
        return (value1.Value == value2);
    }

    public static bool operator !=(TSBool value1, bool value2)
    {
        return (value1.Value != value2);
    }

    public static bool operator ==(bool value1, TSBool value2)
    {
        return (value1 == value2.Value);
    }

    public static bool operator !=(bool value1, TSBool value2)
    {
        return (value1 != value2.Value);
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

    #region Public Methods

    #region Equals, GetHashCode and ToString

    public override bool Equals(object obj)
    {
        if (obj is TSBool)
        {
            return (this == (TSBool)obj);
        }
        else if (obj is bool)
        {
            return (Value == (bool)obj);
        }
        else
        {
            return false;
        }
    }

    public override int GetHashCode()
    {
        return Value.GetHashCode();
    }

    public override string ToString()
    {
        return Value.ToString();
    }

    #endregion

    #endregion

    #region Constructors

    /// <summary>
    /// Being a struct, it is copied when passed or assigned, and a copy does not share atomic
    /// updates with the original.
    /// </summary>
    public TSBool(bool value)
    {
        if (value)
        {
            _value = 1;
        }
        else
        {
            _value = 0;
        }
    }

    #endregion

    #region Private Static Methods

    private static int GetInternalValue(bool value)
    {
        if (value)
        {
            return 1;
        }
        else
        {
            return 0;
        }
    }

    #endregion
}
