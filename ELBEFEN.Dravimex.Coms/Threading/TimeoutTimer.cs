/*
 * Fires a callback once, with the given state, after the timeout. Elapsed and Dispose both clear
 * _timer under _lock, and whichever does it first wins, so the callback runs at most once and a
 * Dispose that gets the lock first stops it.
 */
using System;
using System.Threading;

namespace ELBEFEN.Dravimex.Coms.Threading
{
    /// <summary>
    /// Calls back once with the given state when the timeout passes, unless disposed first.
    /// </summary>
    internal sealed class TimeoutTimer : IDisposable
    {
        private readonly object _lock = new object();
        private readonly TimerCallback _callback;
        private readonly object _state;
        private Timer _timer;

        public TimeoutTimer(TimerCallback callback, TimeSpan timeout, object state)
        {
            _callback = callback;
            _state = state;
            // Held while assigning, so an Elapsed that fires at once, as with a zero timeout,
            // waits and then finds _timer set.
            lock (_lock)
                _timer = new Timer(new TimerCallback(Elapsed), null, timeout, Timeout.InfiniteTimeSpan);
        }

        private void Elapsed(object unused)
        {
            lock (_lock)
            {
                if (_timer == null)
                    return;
                _timer.Dispose();
                _timer = null;
            }
            _callback(_state);
        }

        public void Dispose()
        {
            lock (_lock)
            {
                if (_timer != null)
                {
                    _timer.Dispose();
                    _timer = null;
                }
            }
        }
    }
}
