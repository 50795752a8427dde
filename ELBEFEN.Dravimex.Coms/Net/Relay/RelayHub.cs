/*
 * Joins two relay points so that whatever one receives is sent out through the other. Start gets
 * the points from their providers, attaches itself to each and starts both receiving. Each point
 * then forwards incoming data through SendDataToOtherPoint. Close runs once, closes both points
 * and raises Closed. Because a closing point also closes its hub, a failure on either side tears
 * down the whole relay.
 */
using System;
using System.Threading;

namespace ELBEFEN.Dravimex.Coms.Net.Relay
{
    public class RelayHub : IDisposable
    {
        private IRelayPointProvider _provider1;
        private IRelayPointProvider _provider2;
        private TSBool _active;
        private TSBool _disposed;
        private RelayPoint _point1;
        private RelayPoint _point2;

        public RelayHub(IRelayPointProvider provider1, IRelayPointProvider provider2)
        {
            _provider1 = provider1;
            _provider2 = provider2;
        }

        /// <summary>
        /// Opens streams then starts receiving data from both streams.
        /// </summary>
        public void Start()
        {
            // Start goes ahead only when ToggleValue(true) returns true, so later calls do
            // nothing.
            if (_active.ToggleValue(true))
            {
                try
                {
                    _point1 = _provider1.OpenRelayPoint();
                    _point2 = _provider2.OpenRelayPoint();

                    // Close may have run while the points were being opened, when it saw them
                    // unset, so the newly opened points are closed here directly.
                    if (Disposed)
                    {
                        Dispose(true);
                        return;
                    }

                    _point1.SetRelayHub(this);
                    _point2.SetRelayHub(this);

                    _point1.BeginReceiving();
                    _point2.BeginReceiving();
                }
                catch
                {
                    // Any failure while opening or starting either point closes the hub and
                    // whatever was already opened.
                    Close();
                }
            }
        }

        public void BeginStart()
        {
            // If the work item cannot be queued, the hub is closed instead of being left
            // unstarted.
            if (!ThreadPool.QueueUserWorkItem(DoStartBackground))
            {
                Close();
            }
        }

        private void DoStartBackground(object state)
        {
            try
            {
                Start();
            }
            catch
            {
                Close();
            }
        }

        public bool IsActive
        {
            get
            {
                return _active.Value && !Disposed;
            }
        }

        internal void SendDataToOtherPoint(RelayPoint sourcePoint, byte[] buffer, int offset, int length)
        {
            if (Disposed) {
                // This exception reaches RelayPoint.OnDataReceived, which closes the sending
                // point.
                throw new ObjectDisposedException(typeof(RelayHub).Name);
            }

            // Any point other than _point1 counts as the second point, so its data goes to
            // _point1.
            if (sourcePoint == _point1)
            {
                _point2.SendData(buffer, offset, length);
            }
            else
            {
                _point1.SendData(buffer, offset, length);
            }
        }

        #region IDisposable Members

        /// <summary>
        /// Closing a point calls Close on this hub again. That call returns at once because
        /// _disposed is already set, which ends the recursion.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (_point1 != null) {
                _point1.Close();
            }

            if (_point2 != null) {
                _point2.Close();
            }
        }

        /// <summary>
        /// Closes the relay and releases all resources.
        /// </summary>
        public void Close()
        {
            // Only the first call disposes and raises Closed; errors from either step are
            // swallowed.
            if (_disposed.ToggleValue(true))
            {
                try
                {
                    Dispose(true);
                }
                catch
                {
                } finally
                {
                    try
                    {
                        OnClosed(EventArgs.Empty);
                    }
                    catch
                    {
                    }
                }

                GC.SuppressFinalize(this);
            }
        }

        void IDisposable.Dispose()
        {
            Close();
        }

        protected internal bool Disposed
        {
            get { return _disposed.Value; }
        }

        #endregion

        public event EventHandler Closed;

        protected virtual void OnClosed(EventArgs e)
        {
            if (Closed != null)
            {
                Closed(this, e);
            }
        }

        public DateTime LastReceiveTime {
            get {
                // Reports DateTime.MinValue until both points are open, and after that the later
                // of the two times.
                if (_point1 != null && _point2 != null)
                {
                    var lr1 = _point1.LastReceiveTime;
                    var lr2 = _point2.LastReceiveTime;

                    if (lr1 > lr2)
                    {
                        return lr1;
                    }

                    return lr2;
                }

                return DateTime.MinValue;
            }
        }

        public DateTime LastSendTime
        {
            get {
                if (_point1 != null && _point2 != null)
                {
                    var ls1 = _point1.LastSendTime;
                    var ls2 = _point2.LastSendTime;

                    if (ls1 > ls2)
                    {
                        return ls1;
                    }

                    return ls2;
                }

                return DateTime.MinValue;
            }
        }
    }
}
