/*
 * Base class for one end of a relay. Subclasses start reading in BeginReceiving, report incoming
 * bytes through OnDataReceived and write outgoing bytes in OnSendData. This class timestamps both
 * directions and, on any failure, closes itself and with it the hub. It is also its own
 * IRelayPointProvider, returning itself, so an already open point can be given to a RelayHub.
 */
using System;
using System.Threading;

namespace ELBEFEN.Dravimex.Coms.Net.Relay
{
    public abstract class RelayPoint : IRelayPointProvider, IDisposable
    {
        private RelayHub _relayHub;
        private TSDateTime _lastReceiveTime;
        private TSDateTime _lastSendTime;
        private TSBool _disposed;

        protected abstract void OnSendData(byte[] buffer, int offset, int length);

        public RelayHub RelayHub
        {
            get { return _relayHub; }
        }

        protected abstract internal void BeginReceiving();

        internal void SetRelayHub(RelayHub hub)
        {
            // Set by RelayHub.Start before receiving begins.
            Interlocked.Exchange(ref _relayHub, hub);
        }

        public bool IsActive
        {
            get
            {
                return !Disposed && RelayHub != null && RelayHub.IsActive;
            }
        }

        protected void OnDataReceived(byte[] buffer, int offset, int length)
        {
            try
            {
                // The receive time is recorded before forwarding, so it changes even when
                // forwarding throws and the point closes.
                _lastReceiveTime.SetUtcNow();
                RelayHub.SendDataToOtherPoint(this, buffer, offset, length);
            } catch {
                Close();
            }
        }

        internal void SendData(byte[] buffer, int offset, int length)
        {
            try
            {
                OnSendData(buffer, offset, length);
                // The send time is updated only after OnSendData returns without throwing.
                _lastSendTime.SetUtcNow();
            } catch {
                Close();
            }
        }

        #region IDisposable Members

        protected virtual void Dispose(bool disposing)
        {
            // Closing the hub also closes the other point. The hub's own close guard stops the
            // calls from coming back round without end.
            if (disposing && _relayHub != null) {
                _relayHub.Close();
            }
        }

        /// <summary>
        /// Closes the relay and releases all resources.
        /// </summary>
        public void Close()
        {
            if (_disposed.ToggleValue(true))
            {
                try
                {
                    Dispose(true);
                } catch {}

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

        RelayPoint IRelayPointProvider.OpenRelayPoint()
        {
            return this;
        }

        public DateTime LastReceiveTime {
            get {
                return _lastReceiveTime.Value;
            }
        }

        public DateTime LastSendTime
        {
            get {
                return _lastSendTime.Value;
            }
        }
    }
}
