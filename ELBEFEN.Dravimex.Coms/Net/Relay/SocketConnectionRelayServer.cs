/*
 * Socket server that forwards every accepted connection to one configured host and port. For each
 * accepted stream, CreateServerConnection builds a RelayConnection. Its Connect opens an outgoing
 * SocketRelayPoint to RelayEndPoint, wraps the accepted stream in a StreamRelayPoint and joins the
 * two with a RelayHub, so bytes flow both ways until either side closes. RelayTableDictionary maps
 * a connection type byte to a HostEndPoint and refuses edits once locked. HostEndPoint checks and
 * holds a readonly host and port.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Threading;

using ELBEFEN.Dravimex.Coms.Transmission;

namespace ELBEFEN.Dravimex.Coms.Net.Relay
{
    /// <summary>
    /// Provides relaying services for socket connections.
    /// </summary>
    public class SocketConnectionRelayServer : EnhancedSocketServer<SocketConnectionRelayServer.RelayConnection>
    {
        /// <summary>
        /// Read and replaced from different threads; writes go through Interlocked.Exchange.
        /// </summary>
        private HostEndPoint _relayEndPoint;

        #region Constructors

        public SocketConnectionRelayServer()
        {
            InitClass();
        }

        public SocketConnectionRelayServer(int port)
            : base(port)
        {
            InitClass();
        }

        public SocketConnectionRelayServer(string bindingHost, int port)
            : base(bindingHost, port)
        {
            InitClass();
        }

        public SocketConnectionRelayServer(string[] bindingHosts, int port)
            : base(bindingHosts, port)
        {
            InitClass();
        }

        public SocketConnectionRelayServer(IPAddress address, int port)
            : base(address, port)
        {
            InitClass();
        }

        public SocketConnectionRelayServer(IPAddress[] addresses, int port)
            : base(addresses, port)
        {
            InitClass();
        }

        public SocketConnectionRelayServer(IPEndPoint endPoint)
            : base(endPoint)
        {
            InitClass();
        }

        public SocketConnectionRelayServer(IPEndPoint[] endPoints)
            : base(endPoints)
        {
            InitClass();
        }

        #endregion

        private void InitClass()
        {
            // Switches off the base server's ReadConnectionType for this server.
            ReadConnectionType = false;
        }

        public HostEndPoint RelayEndPoint
        {
            get { return _relayEndPoint; }
            set { Interlocked.Exchange(ref _relayEndPoint, value); }
        }

        /// <summary>
        /// Creates the server connection.
        /// </summary>
        /// <param name="socketStream">Socket stream.</param>
        /// <param name="connectionType">Connection type.</param>
        /// <returns>Server connection.</returns>
        protected override RelayConnection CreateServerConnection(ISocketStream socketStream, byte connectionType)
        {
            // Read once into a local, so the null check and the use see the same endpoint even if
            // RelayEndPoint changes at the same time. Accepting while no endpoint is set throws
            // ApplicationException.
            var relayEndPoint = RelayEndPoint;

            if (relayEndPoint == null) {
                throw new ApplicationException( "The connection cannot be relayed: relay point not set." );
            }

            return new RelayConnection(this, socketStream.Stream, relayEndPoint);
        }

        /// <summary>
        /// Server-side connection that owns one RelayHub. LastReceiveTime and LastSendTime read
        /// that hub, so they work only after Connect has created it.
        /// </summary>
        public class RelayConnection : ISocketConnection
        {
            private SocketConnectionRelayServer _owner;
            private Stream _socketStream;
            private HostEndPoint _relayEndpoint;
            private TSBool _connected;
            private RelayHub _relayHub;

            internal RelayConnection(SocketConnectionRelayServer owner, Stream socketStream, HostEndPoint relayEndpoint)
            {
                _owner = owner;
                _socketStream = socketStream;
                _relayEndpoint = relayEndpoint;
            }

            void ISocketConnection.Connect()
            {
                try
                {
                    // The outgoing connection uses the listening server's Nagle setting.
                    var socketRelayPoint = new SocketRelayPoint(_relayEndpoint.Host, _relayEndpoint.Port, _owner.EnableNagle);
                    var streamRelayPoint = new StreamRelayPoint(_socketStream);

                    _relayHub = new RelayHub(socketRelayPoint, streamRelayPoint);
                    // The hub's Closed event closes this connection and raises Disconnected, so a
                    // failure on either side ends it.
                    _relayHub.Closed += _relayHub_Closed;
                    _relayHub.Start();

                    _connected.Value = true;
                }
                catch
                {
                    // A failed setup closes whatever was created and rethrows, so the caller sees
                    // the error.
                    Close();
                    throw;
                }
            }

            private void _relayHub_Closed(object sender, EventArgs e)
            {
                Close();
            }

            public void Disconnect()
            {
                Close();
            }

            /// <summary>
            /// Closes the connection and releases the related resources.
            /// </summary>
            private void Close()
            {
                // Reached from Disconnect, from a failed Connect and from the hub's Closed event.
                // Disconnected is raised in the finally block even when closing the hub or stream
                // throws.
                try
                {
                    try
                    {
                        _connected.Value = false;

                        if (_relayHub != null)
                        {
                            _relayHub.Close();
                        }

                        if (_socketStream != null)
                        {
                            _socketStream.Close();
                        }
                    }
                    catch
                    {
                    }
                }
                finally
                {
                    try
                    {
                        if (Disconnected != null)
                        {
                            Disconnected(this, EventArgs.Empty);
                        }
                    }
                    catch
                    {
                    }
                }
            }

            /// <summary>
            /// Ping is not supported for relayed connections and returns NotImplemented.
            /// </summary>
            PingResult ISocketConnection.Ping(TimeSpan timeout)
            {
                return PingResult.NotImplemented;
            }

            public event EventHandler Disconnected;

            /// <summary>
            /// Gets if the connection is established.
            /// </summary>
            public bool IsConnected
            {
                get { return _connected.Value; }
            }

            public DateTime LastReceiveTime
            {
                get { return _relayHub.LastReceiveTime; }
            }

            public DateTime LastSendTime
            {
                get { return _relayHub.LastSendTime; }
            }
        }

        /// <summary>
        /// Relay targets looked up by connection type. SetRelay overwrites an existing entry for
        /// the same type, and a lookup of an unknown type returns null. Once Locked is set, Clear
        /// and SetRelay throw InvalidOperationException, while lookups still work.
        /// </summary>
        public class RelayTableDictionary
        {
            private Dictionary<byte, HostEndPoint> _hostRelays = new Dictionary<byte, HostEndPoint>();
            private TSBool _locked;

            public void Clear()
            {
                CheckLockBeforeEdit();
                _hostRelays.Clear();
            }

            public void SetRelay(byte connectionType, HostEndPoint endPoint)
            {
                CheckLockBeforeEdit();
                _hostRelays[connectionType] = endPoint;
            }

            public HostEndPoint GetRelayHostEndPoint(byte connectionType)
            {
                HostEndPoint hostEndPoint;

                if (_hostRelays.TryGetValue(connectionType, out hostEndPoint))
                {
                    return hostEndPoint;
                }

                return null;
            }

            private void CheckLockBeforeEdit()
            {
                if (_locked.Value)
                {
                    throw new InvalidOperationException("The relay table has been locked.");
                }
            }

            /// <summary>
            /// Internal, so only code in this assembly can read or change the lock.
            /// </summary>
            internal bool Locked
            {
                get { return _locked.Value; }
                set { _locked.Value = value; }
            }
        }

        public class HostEndPoint
        {
            public readonly string Host;
            public readonly int Port;

            /// <summary>
            /// A null or empty host throws ArgumentException, and a port of zero or less throws
            /// ArgumentNullException; both fields are readonly after construction.
            /// </summary>
            public HostEndPoint(string host, int port)
            {
                if (String.IsNullOrEmpty(host))
                {
                    throw new ArgumentException("Host");
                }

                if (port <= 0)
                {
                    throw new ArgumentNullException("Port");
                }

                Host = host;
                Port = port;
            }
        }
    }
}
