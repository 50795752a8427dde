using System;
using System.Threading;

/// <summary>
/// A thread safe TimeSpan value, kept as its ticks so reads and writes are atomic.
/// </summary>
internal struct TSTimeSpan
{
    private long _ticks;

    public TSTimeSpan(TimeSpan value)
    {
        _ticks = value.Ticks;
    }

    public TimeSpan Value
    {
        get { return new TimeSpan(Interlocked.Read(ref _ticks)); }
        set { Interlocked.Exchange(ref _ticks, value.Ticks); }
    }

    public static implicit operator TimeSpan(TSTimeSpan value)
    {
        return value.Value;
    }
}
