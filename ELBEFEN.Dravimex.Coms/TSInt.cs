using System.Threading;

/// <summary>
/// A thread safe int counter.
/// </summary>
internal struct TSInt
{
    private int _value;

    public int Value
    {
        get { return Interlocked.CompareExchange(ref _value, 0, 0); }
    }

    /// <summary>
    /// Atomically adds one and returns the new value.
    /// </summary>
    public int Increment()
    {
        return Interlocked.Increment(ref _value);
    }
}
