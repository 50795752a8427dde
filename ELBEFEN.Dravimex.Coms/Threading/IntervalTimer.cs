/*
 * Runs a callback on pool threads with one interval between the end of a call and the start of the
 * next. The Timer is only ever armed one-shot by Arm, and Tick re-arms it after the callback
 * returns; _lock guards the fields shared by the setters, Tick and Dispose, and a null _timer
 * marks disposal.
 */
using System;
using System.Threading;

namespace ELBEFEN.Dravimex.Coms.Threading
{
    /// <summary>
    /// Calls back every Interval while Active. It is created inactive. The next tick is armed only
    /// after the callback returns, so ticks never overlap.
    /// </summary>
    internal sealed class IntervalTimer : IDisposable
    {
        private readonly object _lock = new object();
        private readonly TimerCallback _callback;
        private Timer _timer;
        private TimeSpan _interval;
        private bool _active;

        public IntervalTimer(TimerCallback callback, TimeSpan interval)
        {
            _callback = callback;
            _interval = interval;
            // Created with no due time, so nothing fires until Active is set true.
            _timer = new Timer(new TimerCallback(Tick), null, Timeout.Infinite, Timeout.Infinite);
        }

        public bool Active
        {
            set
            {
                lock (_lock)
                {
                    if (_active == value || _timer == null)
                        return;
                    _active = value;
                    Arm();
                }
            }
        }

        /// <summary>
        /// A new interval applies from now on when the timer is active.
        /// </summary>
        public TimeSpan Interval
        {
            set
            {
                lock (_lock)
                {
                    _interval = value;
                    // Re-arming restarts the countdown: with 10 s set and 7 s gone, setting 5 s
                    // fires 5 s from now.
                    if (_timer != null)
                        Arm();
                }
            }
        }

        private void Arm()
        {
            if (_active)
                _timer.Change(_interval, Timeout.InfiniteTimeSpan);
            else
                _timer.Change(Timeout.Infinite, Timeout.Infinite);
        }

        private void Tick(object state)
        {
            lock (_lock)
            {
                if (!_active || _timer == null)
                    return;
            }
            // The lock is dropped before the callback so it and other threads can change Active or
            // Interval meanwhile.
            try
            {
                _callback(null);
            }
            finally
            {
                // Re-armed in finally, so a callback that throws still gets its next tick; a stop
                // or Dispose during the call leaves it unarmed.
                lock (_lock)
                {
                    if (_active && _timer != null)
                        Arm();
                }
            }
        }

        public void Dispose()
        {
            lock (_lock)
            {
                _active = false;
                if (_timer != null)
                {
                    _timer.Dispose();
                    _timer = null;
                }
            }
        }
    }
}
