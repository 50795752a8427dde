using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using System.Security.Cryptography.X509Certificates;
using System.Xml.Serialization;

using ELBEFEN.Dravimex.Coms.Threading;

using ELBEFEN.Dravimex.Coms.Serialization;
using ELBEFEN.Dravimex.Coms.ProxyServices;
using ELBEFEN.Dravimex.Coms.PKI;

namespace ELBEFEN.Dravimex.Coms.Net
{
    /// <summary>
    /// General TCP/IP socket server
    /// </summary>
    public abstract partial class SocketServer<TConnection>: IRadixConnectionOwner, IDisposable
        where TConnection : class, ISocketConnection
    {
        /// <summary>
        /// Used by the Connecting, Connected and Disconnected events.
        /// </summary>
        public class ConnectionEventArgs: EventArgs
        {
            public readonly TConnection Connection;

            public ConnectionEventArgs(TConnection connection)
            {
                Connection = connection;
            }
        }

        /// <summary>
        /// Connection is null when opening failed before the connection object was created.
        /// </summary>
        public class ConnectionExceptionEventArgs: ConnectionEventArgs
        {
            public readonly Exception Exception;

            public ConnectionExceptionEventArgs(TConnection connection, Exception exception)
                : base(connection)
            {
                Exception = exception;
            }
        }

        public class ConnectionsEventArgs: EventArgs
        {
            public readonly TConnection[] Connections;

            public ConnectionsEventArgs(TConnection[] connections)
            {
                Connections = connections;
            }
        }

        public delegate void ConnectionEventHandler(SocketServer<TConnection> sender, ConnectionEventArgs e);
        public delegate void ConnectionExceptionEventHandler(SocketServer<TConnection> sender, ConnectionExceptionEventArgs e);
        public delegate void ConnectionsEventHandler(SocketServer<TConnection> sender, ConnectionsEventArgs e);

        private SSLMode _sslMode;
        private X509Certificate2 _hostCertificate;
        private PKIMode _pkiMode;
        private SignedKeyPair _pkiServerSignedKey;
        private CertificateStore _pkiTrustedCerts;
        private bool _pkiRequireClientCertificate;
        private bool _pkiValidateClientCertificateWhenNotRequired;

        private X509Certificate2 _tempCertificate;
        private TSDateTime _tempCertBirth;

        /// <summary>
        /// Indicates whether to use SSL handshake and what signature level to require/ allow from client side.
        /// </summary>
        public SSLMode SSLMode
        {
            get { return _sslMode; }
            set
            {
                // SSL and PKI settings can only change while stopped. They are read by connections
                // through IRadixConnectionOwner during their handshakes.
                if(IsActive)
                    throw new InvalidOperationException("SSL parameters cannot be set while active.");
                _sslMode = value;
            }
        }

        /// <summary>
        /// Gets or sets  the SSL server certificate to use for connections. 
        /// If not set, a temporary certificate is generated at server start.
        /// </summary>
        public virtual X509Certificate2 HostSSLCertificate
        {
            // An explicitly set certificate always takes precedence. Without one, this returns
            // null until Start generates a temporary certificate.
            get { return _hostCertificate == null ? _tempCertificate : _hostCertificate; }
            set
            {
                if(IsActive)
                    throw new InvalidOperationException("SSL parameters cannot be set while active.");
                _hostCertificate = value;
            }
        }

        /// <summary>
        /// Indicates whether Private Key Infrastructure (including key signature, exchange and chain authentication) should be used.
        /// When enabled, the server private key has to be set via <see cref="SignedPKIServerKey"/> before Start() is called.
        /// </summary>
        public PKIMode PKIMode
        {
            get { return _pkiMode; }
            set
            {
                if(IsActive)
                    throw new InvalidOperationException("PKI parameters cannot be set while active.");
                _pkiMode = value;
            }
        }

        /// <summary>
        /// Sets the private key information to use during client-server key exchange when <see cref="PKIMode"/> is enabled.
        /// </summary>
        public SignedKeyPair SignedPKIServerKey
        {
            get { return _pkiServerSignedKey; }
            set
            {
                if(IsActive)
                    throw new InvalidOperationException("PKI parameters cannot be set while active.");
                _pkiServerSignedKey = value;
            }
        }

        /// <summary>
        /// Stores the trusted client certificates
        /// </summary>
        public CertificateStore TrustedPKICertificates
        {
            get
            {
                // Created on first access, so callers can add certificates without assigning a
                // store.
                if(_pkiTrustedCerts == null)
                    _pkiTrustedCerts = new CertificateStore();

                return _pkiTrustedCerts;
            }
            set { _pkiTrustedCerts = value; }
        }

        /// <summary>
        /// Indicates whether clients need to send a valid certificate for connections to succeed when <see cref="PKIMode"/> is enabled.
        /// </summary>
        public bool RequireClientPKICertificate
        {
            get { return _pkiRequireClientCertificate; }
            set
            {
                if(IsActive)
                    throw new InvalidOperationException("PKI parameters cannot be set while active.");
                _pkiRequireClientCertificate = value;
            }
        }

        /// <summary>
        /// Indicates whether client certificates should be validated even if clients do not send to back and <see cref="RequireClientPKICertificate"/> is false.
        /// </summary>
        public bool ValidateClientPKICertificateWhenNotRequired
        {
            get { return _pkiValidateClientCertificateWhenNotRequired; }
            set
            {
                if(IsActive)
                    throw new InvalidOperationException("PKI parameters cannot be set while active.");
                _pkiValidateClientCertificateWhenNotRequired = value;
            }
        }

        /// <summary>
        /// Return the proxy service engine instance to use for service method calls (RPC).
        /// </summary>
        public virtual ServiceEngine ServiceEngine { get { return ServiceEngine.DefaultInstance; } }

        private ServiceRegistrySelectionModes _remoteCallRegistrySelection = ServiceRegistrySelectionModes.AllowAny;

        /// <summary>
        /// Indicates how to validate client requests to service methods - the three possible choices are strict validation, 
        /// lax validation and no validation. With strict validation, all service classes and methods must be registered in a 
        /// <see cref="ServiceRegistry"/>.
        /// </summary>
        public ServiceRegistrySelectionModes RemoteCallRegistrySelection
        {
            get { return _remoteCallRegistrySelection; }
            set { _remoteCallRegistrySelection = value; }
        }

        /// <summary>
        /// Return the proxy service registry this server will use to resolve client requests.
        /// See also <see cref="RemoteCallRegistrySelection"/> and <see cref="FindServiceInfoForRemoteCall"/>.       
        /// </summary>
        public ServiceRegistry ServiceRegistry
        {
            get { return _serviceRegistry; }
            set { Interlocked.Exchange<ServiceRegistry>(ref _serviceRegistry, value); }
        }
        private ServiceRegistry _serviceRegistry;

        /// <summary>
        /// Return class and method information targeted by a remote request, or null if no service registry is defined or the request method cannot be found/ validated in the registry.
        /// </summary>
        public virtual ServiceInfo FindServiceInfoForRemoteCall(RadixConnection connection, ProxyMethodCall methodCall)
        {
            // Returns null when no registry is set. The lookup is by ServiceTargetName only.
            return _serviceRegistry == null ? null : _serviceRegistry.GetServiceInfo(ServiceEngine, methodCall.ServiceTargetName);
        }


        /// <summary>
        /// Indicates whether a certificate is trusted for connection establishment.
        /// Default implementation checks the list of certificates to trust.
        /// </summary>
        protected virtual bool IsTrustedCertificate(Certificate certificate)
        {
            // This reads the field directly. A store that was never created through
            // TrustedPKICertificates trusts no certificate.
            return _pkiTrustedCerts != null && _pkiTrustedCerts.Contains(certificate);
        }


        //--------------------------------------------
        #region IRadixConnectionOwner Members

        ServiceRegistrySelectionModes IRadixConnectionOwner.RemoteCallRegistrySelection { get { return this.RemoteCallRegistrySelection; } }
        SSLMode IRadixConnectionOwner.SSLMode { get { return this.SSLMode; } }
        X509Certificate2 IRadixConnectionOwner.HostSSLCertificate { get { return this.HostSSLCertificate; } }
        PKIMode IRadixConnectionOwner.PKIMode { get { return this.PKIMode; } }
        SignedKeyPair IRadixConnectionOwner.SignedPKIKey { get { return this.SignedPKIServerKey; } }
        bool IRadixConnectionOwner.IsTrustedCertificate(Certificate certificate) { return IsTrustedCertificate(certificate); }
        bool IRadixConnectionOwner.ServerRequiresClientPKICertificate { get { return this.RequireClientPKICertificate; } }
        bool IRadixConnectionOwner.ServerValidatesClientPKICertificateWhenNotRequired { get { return this.ValidateClientPKICertificateWhenNotRequired; } }
        bool IRadixConnectionOwner.EnableNagle { get { return this.EnableNagle; } }
        #endregion
        //--------------------------------------------


        private bool _enableNagle;

        /// <summary>
        /// Indicates whether to enable Nagle algorithm for new client connections.
        /// </summary>
        public virtual bool EnableNagle
        {
            get { return _enableNagle; }
            set { _enableNagle = value; }
        }

        public event ConnectionEventHandler Connected;
        public event ConnectionEventHandler Connecting;
        public event ConnectionExceptionEventHandler OpenConnectionException;
        public event ConnectionEventHandler Disconnected;

        public event ConnectionsEventHandler ConnectionCheck;

        private TSBool _disposed;

        /// <summary>
        /// Port 0 lets the operating system choose a free port. After Start, EndPoints reports the
        /// port that was actually bound.
        /// </summary>
        public SocketServer(): this(new IPEndPoint(IPAddress.Loopback, 0)) { }
        /// <summary>
        /// Binds every local IPv4 interface.
        /// </summary>
        public SocketServer(int port): this(new IPEndPoint(IPAddress.Any, port)) { }
        public SocketServer(string bindingHost, int port): this(Utils.GetIPEndPoints(bindingHost, port)) { }
        public SocketServer(string[] bindingHosts, int port): this(Utils.GetIPEndPoints(bindingHosts, port)) { }
        public SocketServer(IPAddress address, int port): this(new IPEndPoint(address, port)) { }
        public SocketServer(IPAddress[] addresses, int port): this(Utils.GetIPEndPoints(addresses, port)) { }

        public SocketServer(IPEndPoint endPoint): this(new IPEndPoint[]{endPoint}) { }
        public SocketServer(IPEndPoint[] endPoints)
        {
            _serviceRegistry = new ServiceRegistry();
            _listeners = new List<ListenerState>(endPoints.Length);
            foreach(IPEndPoint endPoint in endPoints)
            {
                ListenerState state = new ListenerState(endPoint);
                _listeners.Add(state);
            }

            _connections = new List<TConnection>();
            _pingTimer = new IntervalTimer(new TimerCallback(PingCheck), PingCheckInterval);

            Utils.RegisterAutoDisposeObject(this);
        }

        ~SocketServer() { Dispose(false); }
        public void Dispose() { Dispose(true); GC.SuppressFinalize(this); }
        protected virtual void Dispose(bool disposing)
        {
            // Cleanup runs only from Dispose(); the finalizer path does nothing. It stops
            // listening before closing connections, so no new client is added while the existing
            // ones are being closed.
            if(disposing && _disposed.ToggleValue(true))
            {
                Utils.UnregisterAutoDisposeObject(this);
                Stop();
                CloseAllConnections();

                if(_pingTimer != null)
                {
                    _pingTimer.Dispose();
                    _pingTimer = null;
                }
            }
        }

        private class ListenerState
        {
            public IPEndPoint EndPoint;
            public TcpListener Listener;

            public ListenerState(IPEndPoint endPoint)
            {
                EndPoint = endPoint;
                Listener = new TcpListener(endPoint);
                // This must be set before the listener starts, because the setting applies when
                // the socket is bound. It stops other sockets from binding the same address and
                // port.
                Listener.ExclusiveAddressUse = true;
            }
        }
        private List<ListenerState> _listeners;


        /// <summary>
        /// Returns all end points associated with the <see cref="SocketServer{TConnection}"/> listener.
        /// </summary>
        public IPEndPoint[] EndPoints
        {
            get
            {
                List<IPEndPoint> endPoints = new List<IPEndPoint>(_listeners.Count);
                foreach(ListenerState state in _listeners)
                    endPoints.Add(state.Listener.LocalEndpoint as IPEndPoint);
                return endPoints.ToArray();
            }
        }

        private TSBool _active;

        /// <summary>
        /// Indicates whether the server is active (non-disposed and started).
        /// </summary>
        public bool IsActive { get{ return _active && !_disposed; } }


        private TimeSpan _connectionTimeout = TimeSpan.FromSeconds(45);

        /// <summary>
        /// Indicates the timeout to use when trying to connect/ authenticate/ initialize the streams of all incoming connections
        /// </summary>
        public TimeSpan ConnectionTimeout
        {
            get { return _connectionTimeout; }
            set { _connectionTimeout = value; }
        }


        private TimeSpan _pingCheckInterval = TimeSpan.FromMinutes(3);

        /// <summary>
        /// Indicates how often to check connections for hanging and send pings to hanging and idle connections
        /// </summary>
        public TimeSpan PingCheckInterval
        {
            get { return _pingCheckInterval; }
            set 
            {
                _pingCheckInterval = value;
                // Also retunes the running timer, so the new interval applies without a restart.
                _pingTimer.Interval = PingCheckInterval;
            }
        }

        private TimeSpan _pingTimeout = TimeSpan.FromMinutes(2.5d);

        /// <summary>
        /// Indicates how much to wait for the client to respond to a ping message before the connection is considered hanging
        /// </summary>
        public TimeSpan PingTimeout
        {
            get { return _pingTimeout; }
            set { _pingTimeout = value; }
        }


        private TimeSpan _lastReadPingTriggerTimeout = TimeSpan.FromMinutes(5);

        /// <summary>
        /// Indicates how much to wait from the last read operation before a ping message is sent
        /// </summary>
        public TimeSpan LastReadPingTriggerTimeout
        {
            get { return _lastReadPingTriggerTimeout; }
            set { _lastReadPingTriggerTimeout = value; }
        }


        private void StartPingCheckTimer()
        {
            _pingTimer.Active = true;
        }

        private void StopPingCheckTimer()
        {
            _pingTimer.Active = false;
        }


        private List<TConnection> _connections;

        /// <summary>
        /// Return all connections handled currently by the server.
        /// </summary>
        public TConnection[] Connections
        {
            get
            {
                List<TConnection> connections = null;
                lock(_connections)
                {
                    // The copy is taken under the lock, so callers can iterate it while
                    // connections are added and removed.
                    connections = new List<TConnection>(_connections);
                }
                return connections.ToArray();
            }
        }

        /// <summary>
        /// Return number of connections currently handled by the server.
        /// </summary>
        public int ConnectionCount
        {
            get
            {
                lock(_connections)
                {
                    return _connections.Count;
                }
            }
        }

        /// <summary>
        /// Close all current connections, with undefined effects on running transactions.
        /// </summary>
        public void CloseAllConnections()
        {
            try
            {
                // Work on a snapshot, because each Disconnect raises Disconnected, and that
                // removes entries from _connections under the same lock. A failure on one
                // connection does not stop the others from being closed.
                TConnection[] connections = Connections;
                foreach(TConnection connection in connections)
                {
                    try { connection.Disconnect(); }
                    catch { }
                }
            }
            catch { }
        }


        private IntervalTimer _pingTimer;

        private bool _readConnectionType = false;
        protected virtual bool ReadConnectionType
        {
            get { return _readConnectionType; }
            set { _readConnectionType = value; }
        }

        protected virtual void OnBeforeStart()
        {
            // This runs before any listener starts, so a temporary certificate exists before the
            // first client handshake.
            if(this.HostSSLCertificate == null)
            {
                _tempCertificate = Security.GenerateTempSSLCertificate();
                _tempCertBirth.SetUtcNow();
            }
        }

        /// <summary>
        /// Start the server and listen for client connections.
        /// </summary>
        public void Start()
        {
            if(_disposed)
                throw new ObjectDisposedException(GetType().Name);

            // Only the call for which ToggleValue returns true runs the start sequence, so
            // repeated Start calls do nothing.
            if(_active.ToggleValue(true))
            {
                OnBeforeStart();

                try
                {
                    lock(_listeners)
                    {
                        foreach(ListenerState state in _listeners)
                        {
                            // The backlog is 100 pending connections per listener.
                            state.Listener.Start(100);
                            state.Listener.BeginAcceptSocket(new AsyncCallback(AcceptNewClient), state);
                        }
                    }
                }
                catch
                {
                    Stop();
                    throw;
                }
                
                StartPingCheckTimer();

                OnStarted();
            }
        }

        protected virtual void OnStarted()
        {
        }

        /// <summary>
        /// Stop listening for client connections.
        /// </summary>
        public void Stop()
        {
            try
            {
                // Stop only stops accepting and pinging. Open connections stay up until
                // CloseAllConnections or Dispose.
                if(_active.ToggleValue(false))
                {
                    StopPingCheckTimer();

                    lock(_listeners)
                    {
                        foreach(ListenerState state in _listeners)
                        {
                            try { state.Listener.Stop(); }
                            catch { }
                        }
                    }

                    OnStopped();
                }
            }
            catch { }
        }

        protected virtual void OnStopped()
        {
        }

        /// <summary>
        /// Called periodically on connection checks; renews the temporary SSL certificate when it is about to expire.
        /// </summary>
        protected virtual void OnPingCheck()
        {
            // Only the generated temporary certificate is renewed; an explicitly set host
            // certificate is never replaced. Interlocked.Exchange makes readers of
            // HostSSLCertificate see either the old certificate or the new one.
            if(_hostCertificate == null && IsTempCertificateExpired)
            {
                Interlocked.Exchange<X509Certificate2>(ref _tempCertificate, Security.GenerateTempSSLCertificate());
                _tempCertBirth.SetUtcNow();
            }
        }

        private bool IsTempCertificateExpired
        {
            get
            {
                TimeSpan span = DateTime.UtcNow.Subtract(_tempCertBirth.Value);
                // TimeSpan.Days counts whole days only. For example, with a validity of 30 days,
                // renewal starts once 28 full days have passed since _tempCertBirth.
                return span.Days >= Security.TempSSLCertValidityDays - 2; 
            }
        }

        /// <summary>
        /// Disconnected connections are never pinged. For example, with the default of 5 minutes, a
        /// connection whose last read was 5 or more minutes ago qualifies.
        /// </summary>
        protected virtual bool ShouldPing(TConnection connection)
        {
            if(!connection.IsConnected)
                return false;

            // ping sent after a certain time passed since the last read operation
            DateTime timeNow = DateTime.UtcNow;
            TimeSpan timePassedRd = (timeNow - connection.LastReceiveTime);
            if(timePassedRd.TotalMinutes >= LastReadPingTriggerTimeout.TotalMinutes)
                return true;

            return false;
        }

        protected virtual void OnConnectionCheck(ConnectionsEventArgs e)
        {
            if(ConnectionCheck != null)
                ConnectionCheck(this, e);
        }


        private void AcceptNewClient(IAsyncResult result)
        {
            ListenerState state = (ListenerState) result.AsyncState;
            Socket client = null;
            try
            {
                // When Stop has closed the listener, the pending accept completes here and
                // EndAcceptSocket throws. The catch swallows it, and the finally does not re-arm
                // because IsActive is false.
                client = state.Listener.EndAcceptSocket(result);
                // The handshake runs on its own thread so that a slow or silent client cannot hold
                // up the accept loop.
                Utils.StartThread(new WaitCallback(OpenRadixConnection), client);
            }
            catch
            {
                try { if(client != null) client.Close(); }
                catch { }
            }
            finally
            {
                // Re-arming only while active keeps one pending accept per listener. Stop then
                // ends the loop without waiting for open connections.
                if(IsActive) // do not wait for connections to terminate
                    state.Listener.BeginAcceptSocket(new AsyncCallback(AcceptNewClient), state);
            }
        }

        private void OpenRadixConnection(object state)
        {
            OpenRadixConnection((Socket) state);
        }

        private void OpenRadixConnection(Socket client)
        {
            TConnection connection = default(TConnection);
            try
            {
                // The server may have stopped between the accept and the start of this thread.
                if(!IsActive)
                {
                    client.Close();
                    return;
                }
                
                // A connection enters _connections only after its handshake succeeds. Failed
                // attempts never appear in Connections and never raise Connected or Disconnected.
                connection = ConnectionTimer.Connect(this, client, (int) ConnectionTimeout.TotalMilliseconds);
                lock(_connections)
                {
                    _connections.Add(connection);
                }

                OnConnected(new ConnectionEventArgs(connection));
            }
            catch(Exception ex)
            {
                try
                {
                    try
                    {
                        // connection is still null when the failure happened inside
                        // ConnectionTimer.Connect, because no value was returned. The event is
                        // then raised with a null Connection.
                        if(connection != null)
                            connection.Disconnected -= new EventHandler(connection_Disconnected);
                        OnOpenConnectionException(new ConnectionExceptionEventArgs(connection, ex));
                    }
                    catch { }
                }
                finally
                {
                    // The socket is closed whatever happens to the exception handlers.
                    try { client.Close(); }
                    catch { }
                }
            }
        }

        protected virtual void OnConnecting(ConnectionEventArgs e)
        {
            if(Connecting != null)
                Connecting(this, e);
        }

        protected virtual void OnConnected(ConnectionEventArgs e)
        {
            if(Connected != null)
                Connected(this, e);
        }

        protected virtual void OnOpenConnectionException(ConnectionExceptionEventArgs e)
        {
            if(OpenConnectionException != null)
                OpenConnectionException(this, e);
        }

        protected abstract TConnection CreateServerConnection(ISocketStream socketStream, byte connectionType);

        /// <summary>
        /// The default returns null, so a subclass that accepts connection type 255 with a
        /// descriptor must override this.
        /// </summary>
        protected virtual TConnection CreateServerConnection(ISocketStream socketStream, ConnectionTypeDescriptor connectionDescriptor)
        {
            return null;
        }

        private class ConnectionTimer
        {
            public static TConnection Connect(SocketServer<TConnection> owner, Socket client, int timeout)
            {
                ConnectionTimer connector = new ConnectionTimer(owner, client, timeout);
                return connector.Connection;
            }

            public TConnection Connection;
            private TSBool _connected;
            private Socket _client;

            private ConnectionTimer(SocketServer<TConnection> owner, Socket client, int timeout)
            {
                // The timer fires once, after timeout milliseconds, and is disposed when this
                // constructor returns or throws. If the handshake has not finished by then, the
                // callback disconnects the connection, or closes the socket while the type is
                // still being read, so that the blocked read or Connect call on this thread fails,
                // and OpenRadixConnection reports it.
                _client = client;
                using(Timer timer = new Timer(new TimerCallback(ConnectionTimeout), null, timeout, Timeout.Infinite))
                {
                    SocketStream socketStream = new SocketStream(client);
                    int connectionType = 0;
                    ConnectionTypeDescriptor descriptor = null;
                    if(owner.ReadConnectionType)
                    {
                        // ReadByte returns -1 at end of stream, so a client that closes before
                        // sending the type byte ends the attempt with EndOfStreamException.
                        connectionType = socketStream.ReadByte();
                        if(connectionType < 0)
                            throw new System.IO.EndOfStreamException();

                        // The value 255 means a serialized ConnectionTypeDescriptor follows. Every
                        // other value is passed on as a plain byte type. When ReadConnectionType
                        // is false, nothing is read and type 0 is used.
                        if(connectionType == 255)
                        {
                            SerializationReader reader = new ELBEFEN.Dravimex.Coms.Serialization.BinarySerialization.BinaryReader(socketStream);
                            descriptor = reader.ReadSerializableObject<ConnectionTypeDescriptor>();
                        }
                    }

                    if(descriptor != null)
                        Connection = owner.CreateServerConnection(socketStream, descriptor);
                    else
                        Connection = owner.CreateServerConnection(socketStream, (byte) connectionType);

                    // send connection notifications

                    Connection.Disconnected += new EventHandler(owner.connection_Disconnected);

                    owner.OnConnecting(new ConnectionEventArgs(Connection));

                    Connection.Connect();

                    // Set only after Connect returns, so the timeout callback no longer tears the
                    // connection down.
                    _connected.Value = true;
                }
            }

            /// <summary>
            /// Runs on a timer thread. Once _connected is set, the timer does nothing. Before the
            /// connection object exists, the client socket is closed instead, and any exception is
            /// swallowed so the timer thread never faults.
            /// </summary>
            private void ConnectionTimeout(object state)
            {
                try
                {
                    if(!this._connected)
                    {
                        if(Connection == null)
                            _client.Close();
                        else
                            Connection.Disconnect();
                    }
                }
                catch { }
            }
        }

        /// <summary>
        /// The handler unsubscribes first, so a repeated Disconnected from the same connection is
        /// not handled twice. Disconnected is raised only if this call actually removed the
        /// connection, which also skips connections that never completed their handshake.
        /// </summary>
        private void connection_Disconnected(object sender, EventArgs e)
        {
            bool removed = false;

            TConnection connection = (TConnection) sender;
            try { connection.Disconnected -= new EventHandler(connection_Disconnected); }
            catch { }

            lock(_connections)
            {
                removed = _connections.Remove(connection);
            }

            if(removed)
                OnDisconnected(new ConnectionEventArgs(connection));
        }

        /// <summary>
        /// Called when a connection is disconnected.
        /// </summary>
        protected virtual void OnDisconnected(ConnectionEventArgs e)
        {
            if(Disconnected != null)
                Disconnected(this, e);
        }
    }
}
