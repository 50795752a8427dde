using System;
using System.Threading;

/// <summary>
/// A thread safe DateTime value, kept as its ticks so reads and writes are atomic.
/// The default value is DateTime.MinValue.
/// </summary>
internal struct TSDateTime
{
    private long _ticks;

    public DateTime Value
    {
        get { return new DateTime(Interlocked.Read(ref _ticks)); }
        set { Interlocked.Exchange(ref _ticks, value.Ticks); }
    }

    public void SetUtcNow()
    {
        Value = DateTime.UtcNow;
    }

    public static explicit operator DateTime(TSDateTime value)
    {
        return value.Value;
    }
}
