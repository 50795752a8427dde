/*
 * Keeps one shared TConnection alive for a host. The host decides through IsActive and
 * IsPersistent whether a connection is wanted, and it creates and opens each connection.
 * GetConnection returns the current connection or builds a new one under a lock, allowing one
 * attempt per 20 seconds unless told otherwise. When a connection drops, or EnsureConnection is
 * called, a thread-pool worker retries until a connected instance exists, optionally pings an idle
 * one, and then rearms a one-shot timer so the check repeats. Each change of the current
 * connection is announced through ConnectionStateChanged on a thread-pool thread.
 */
using System;
using System.Threading;

namespace ELBEFEN.Dravimex.Coms.Net
{
    /// <summary>
    /// Provides <see cref="IPersistentConnection"/> instances.
    /// </summary>
    /// <typeparam name="TConnection">Connection type.</typeparam>
    public class PersistentConnectionProvider<TConnection> where TConnection : class, IPersistentConnection
    {
        /// <summary>
        /// Both default to two minutes: the first is the delay between background checks, the
        /// second how long the connection may go without receiving before it is pinged.
        /// </summary>
        private static readonly TimeSpan DefaultConnectionCheckInterval = TimeSpan.FromMinutes(2);
        private static readonly TimeSpan DefaultPingCheckInterval = TimeSpan.FromMinutes(2);

        /// <summary>
        /// Used both as the minimum gap between connection attempts in GetConnection and as the
        /// sleep between retries in the background loop.
        /// </summary>
        private readonly TimeSpan MinimumConnectionReattemptTime = TimeSpan.FromSeconds(20);

        /// <summary>
        /// Serializes connection creation, so concurrent callers of GetConnection wait on one
        /// attempt instead of each opening their own connection.
        /// </summary>
        private object _connLock = new object();

        private IPersistentConnectionHost<TConnection> _host;
        /// <summary>
        /// Optional extended host, found by casting _host, that is told before and after each
        /// connection attempt.
        /// </summary>
        private IPersistentConnectionHost2<TConnection> _host2;

        /// <summary>
        /// Current connection. It is read without the lock on the fast path, and it is cleared only
        /// by compare-exchange against the instance being dropped, so a newer instance is left in
        /// place.
        /// </summary>
        private TConnection _connection;
        private TSDateTime _lastConnAttempt;

        /// <summary>
        /// How often this class will check if the connection is alive.
        /// It will then attempt to reconnect if necessary.
        /// </summary>
        private TimeSpan _connectionCheckInterval;
        /// <summary>
        /// Set while a background EnsureConnection loop runs, so overlapping requests from the
        /// timer, disconnect events and callers do not start a second loop.
        /// </summary>
        private TSBool _ensureProcessing;
        /// <summary>
        /// Created without a due time, so it fires only after ResetTimer arms it. It is armed
        /// one-shot and rearmed at the end of each background check.
        /// </summary>
        private Timer _checkTimer;

        #region Ping
        private bool _pingConnection;
        /// <summary>
        /// Maximum time to wait for a ping response before declaring it doesn't work anymore.
        /// </summary>
        private TimeSpan _pingTimeout;
        #endregion

        public PersistentConnectionProvider(IPersistentConnectionHost<TConnection> host) : this(host, DefaultConnectionCheckInterval, false, RadixConnection.DefaultPingTimeout)
        {
        }

        public PersistentConnectionProvider(IPersistentConnectionHost<TConnection> host, TimeSpan connectionCheckInterval) : this(host, connectionCheckInterval, false, RadixConnection.DefaultPingTimeout)
        {
        }

        public PersistentConnectionProvider(IPersistentConnectionHost<TConnection> host, TimeSpan connectionCheckInterval, bool ping) : this(host, connectionCheckInterval, ping, RadixConnection.DefaultPingTimeout)
        {
        }

        public PersistentConnectionProvider(IPersistentConnectionHost<TConnection> host, bool ping) : this(host, DefaultConnectionCheckInterval, ping, RadixConnection.DefaultPingTimeout)
        {
        }

        public PersistentConnectionProvider(IPersistentConnectionHost<TConnection> host, bool ping, TimeSpan pingTimeout)
            : this(host, DefaultConnectionCheckInterval, ping, pingTimeout)
        {
        }

        public PersistentConnectionProvider(IPersistentConnectionHost<TConnection> host, TimeSpan connectionCheckInterval, bool ping, TimeSpan pingTimeout)
        {
            _host = host;
            _host2 = _host as IPersistentConnectionHost2<TConnection>;
            _connectionCheckInterval = connectionCheckInterval;
            _pingConnection = ping;
            _pingTimeout = pingTimeout;

            // This check reads the virtual PingConnection, so a subclass override is used. Pinging
            // needs TConnection to implement IPingablePersistentConnection, and this is checked
            // once here instead of on each ping.
            if (PingConnection && !typeof(IPingablePersistentConnection).IsAssignableFrom(typeof(TConnection)))
            {
                throw new InvalidOperationException(String.Format("Pinging cannot be enabled. {0} does not implement the {1} interface.",
                                                                  typeof (TConnection).Name,
                                                                  typeof (IPingablePersistentConnection).Name));
            }

            _checkTimer = new Timer(EnsureConnection);
        }

        /// <summary>
        /// Gets connection. If connection doesn't exist then new one will be created.
        /// In case of failure null will returned. Connections are created not often,
        /// than 20 seconds.
        /// </summary>
        /// <returns>Connection or null.</returns>
        public TConnection GetConnection()
        {
            return GetConnection(false, false);
        }

        /// <summary>
        /// alwaysAttemptConnection skips the 20-second limit between attempts.
        /// </summary>
        public TConnection GetConnection(bool alwaysAttemptConnection)
        {
            return GetConnection(alwaysAttemptConnection, false);
        }

        /// <summary>
        /// Double-checked: a connected instance is returned without locking. Otherwise the state is
        /// checked again under _connLock, because another thread may have just connected. Returns
        /// null when the host is inactive, when the last attempt was too recent, or when creating
        /// or opening fails, since every exception here is swallowed.
        /// </summary>
        private TConnection GetConnection(bool alwaysAttemptConnection, bool isBackgroundRequest)
        {
            var conn = _connection;

            if (conn == null || !conn.IsConnected)
            {
                conn = null;

                lock (_connLock)
                {
                    conn = _connection;
                    if (conn == null || !conn.IsConnected)
                    {
                        if (!_host.IsActive(this)) {
                            return null;
                        }

                        conn = null;

                        var lastConnAttempt = _lastConnAttempt.Value;
                        var now = DateTime.UtcNow;

                        // Example: when the last attempt was 15 seconds ago, this is skipped and
                        // null is returned; at 21 seconds it goes ahead. DateTime.MinValue counts
                        // as no earlier attempt.
                        if (alwaysAttemptConnection || lastConnAttempt == DateTime.MinValue || now.Subtract(lastConnAttempt) > MinimumConnectionReattemptTime)
                        {
                            // The attempt time is recorded before connecting, so a failed attempt
                            // still counts toward the limit.
                            _lastConnAttempt.Value = now;

                            object state = null;

                            try
                            {
                                if (_host2 != null)
                                {
                                    // The state returned by OnStartConnection goes back to
                                    // OnEndConnection in the finally block. That block runs even
                                    // when creation returns null or throws.
                                    state = _host2.OnStartConnection(this, isBackgroundRequest);
                                }

                                var newConn = _host.CreateConnection(this, isBackgroundRequest);

                                if (newConn == null) {
                                    return null;
                                }
                                try {
                                    // The host receives Connection_Disconnected to attach. If
                                    // opening throws, the half-opened connection is disconnected
                                    // before the error reaches the swallowing catch below.
                                    _host.OpenConnection(this, newConn, Connection_Disconnected);
                                } catch {
                                    newConn.Disconnect();
                                    throw;
                                }

                                // The connection is published before the IsConnected check. If it
                                // turns out not to be connected, it is removed only if no other
                                // instance replaced it in the meantime, and null is returned.
                                Interlocked.Exchange(ref _connection, newConn);

                                if (!newConn.IsConnected)
                                {
                                    Interlocked.CompareExchange(ref _connection, null, newConn);
                                }
                                else
                                {
                                    conn = newConn;
                                }

                                TriggerConnectionStateChangedBackground();
                            }
                            catch
                            {
                            }
                            finally
                            {
                                if (_host2 != null)
                                {
                                    _host2.OnEndConnection(this, isBackgroundRequest, state);
                                }
                            }
                        }
                    }
                }
            }
            
            return conn;
        }

        /// <summary>
        /// Resets current connection to allow establish new one.
        /// </summary>
        public void ResetConnection()
        {
            ResetConnection(_connection);
        }

        /// <summary>
        /// Disconnects the given instance, but clears the field only if that instance is still
        /// current, so resetting a stale connection leaves a newer one in place.
        /// </summary>
        private void ResetConnection(TConnection conn)
        {
            if (conn != null)
            {
                conn.Disconnect();
                Interlocked.CompareExchange(ref _connection, null, conn);
                TriggerConnectionStateChangedBackground();
            }
        }

        /// <summary>
        /// Detaches itself from the dropped connection and clears it if it is still current. It
        /// then starts a background reconnect when the host still wants a persistent connection.
        /// </summary>
        private void Connection_Disconnected(object sender, EventArgs e)
        {
            var conn = (TConnection) sender;
            conn.Disconnected -= Connection_Disconnected;
            Interlocked.CompareExchange(ref _connection, null, conn);

            if (_host.IsActive(this) && _host.IsPersistent(this))
            {
                EnsureConnection();
            }

            TriggerConnectionStateChangedBackground();
        }

        public void EnsureConnection()
        {
            // Returns at once; the check runs on the thread pool through the same method the timer
            // calls.
            ThreadPool.QueueUserWorkItem(EnsureConnection);
        }

        /// <summary>
        /// Loops until a connected instance exists, sleeping 20 seconds after each failed attempt.
        /// It stops once the host reports it is inactive or not persistent. The finally block
        /// clears the busy flag and rearms the timer even after the early return, so periodic
        /// checks continue. The outer catch keeps exceptions from escaping the thread-pool or timer
        /// callback, where they would end the process.
        /// </summary>
        private void EnsureConnection(object state)
        {
            try
            {
                if (_ensureProcessing.ToggleValue(true))
                {
                    try
                    {
                        while (_host.IsActive(this) && _host.IsPersistent(this))
                        {
                            try
                            {
                                var conn = GetConnection(false, true);
                                if (conn != null && conn.IsConnected)
                                {
                                    if (PingConnection && conn is IPingablePersistentConnection)
                                    {
                                        var pingable = (IPingablePersistentConnection) conn;

                                        // Only an idle connection is pinged: with the default
                                        // interval, one that received anything within the last two
                                        // minutes is left alone. A failed or throwing ping resets
                                        // it, and a later GetConnection or background check
                                        // connects again.
                                        if (DateTime.UtcNow.Subtract(pingable.LastReceiveTime) > PingCheckInterval) {
                                            try
                                            {
                                                if (Dravimex.Coms.Transmission.PingResultEval.IsFailedPing(pingable.Ping(PingTimeout)))
                                                {
                                                    ResetConnection(conn);
                                                }
                                            } catch {
                                                ResetConnection( conn );
                                            }
                                        }
                                    }
                                    return;
                                }
                            }
                            catch
                            {
                            }

                            Thread.Sleep((int)MinimumConnectionReattemptTime.TotalMilliseconds);
                        }
                    } finally {
                        _ensureProcessing.Value = false;
                        if( _host.IsActive(this) && _host.IsPersistent(this) )
                        {
                            ResetTimer();
                        }
                    }
                }
            }
            catch
            {
            }
        }

        protected virtual TimeSpan ConnectionCheckInterval {
            get {
                return _connectionCheckInterval;
            }
        }

        private void ResetTimer()
        {
            // A period of -1 milliseconds turns off repetition, so the timer fires once after
            // ConnectionCheckInterval and waits to be rearmed.
            _checkTimer.Change(ConnectionCheckInterval, TimeSpan.FromMilliseconds(-1));
        }

        #region Ping
        protected virtual bool PingConnection {
            get {
                return _pingConnection;
            }
        }

        protected virtual TimeSpan PingCheckInterval {
            get {
                return DefaultPingCheckInterval;
            }
        }

        protected virtual TimeSpan PingTimeout {
            get {
                return _pingTimeout;
            }
        }
        #endregion

        public event EventHandler ConnectionStateChanged;

        /// <summary>
        /// Queued to the thread pool, so subscribers do not run on the thread that holds _connLock.
        /// </summary>
        private void TriggerConnectionStateChangedBackground()
        {
            ThreadPool.QueueUserWorkItem(ConnectionStateChangedBackground);
        }

        private void ConnectionStateChangedBackground(object state)
        {
            OnConnectionStateChanged();
        }

        /// <summary>
        /// Exceptions thrown by subscribers are swallowed.
        /// </summary>
        protected virtual void OnConnectionStateChanged()
        {
            try
            {
                if (ConnectionStateChanged != null)
                {
                    ConnectionStateChanged(this, EventArgs.Empty);
                }
            }
            catch
            {
            }
        }
    }
}
