using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Sockets;

using ELBEFEN.Dravimex.Coms;
using ELBEFEN.Dravimex.Coms.Serialization;
using ELBEFEN.Dravimex.Coms.Serialization.BinarySerialization;
using ELBEFEN.Dravimex.Coms.Transmission;
using System.IO;

namespace ELBEFEN.Dravimex.Coms.Net.Relay
{
	/// <summary>
	/// Implements a socket-based multiplexing server of Radix internal connections.
	/// </summary>
	public class SocketRadixConnectionRelayServer : EnhancedSocketServer<SocketRadixConnectionRelayServer.RelayConnection>
	{
		/// <summary>
		/// Creates an instance of this class with defaults.
		/// </summary>
		public SocketRadixConnectionRelayServer()
		{
			InitClass();
		}

		/// <summary>
		/// Creates an instance of this class listening at the given port using any IP on any network interface.
		/// </summary>
		/// <param name="port">The port to listen at.</param>
		public SocketRadixConnectionRelayServer(int port) : base(port)
		{
			InitClass();
		}

		/// <summary>
		/// Creates an instance of this class listening at the given port using any IP on the given network interface.
		/// </summary>
		/// <param name="bindingHost">The network interface to listen at.</param>
		/// <param name="port">The port to listen at.</param>
		public SocketRadixConnectionRelayServer(string bindingHost, int port) : base(bindingHost, port)
		{
			InitClass();
		}

		/// <summary>
		/// Creates an instance of this class listening at the given port using any IP on the given network interfaces.
		/// </summary>
		/// <param name="bindingHosts">The network interfaces to listen at.</param>
		/// <param name="port">The port to listen at.</param>
		public SocketRadixConnectionRelayServer(string[] bindingHosts, int port) : base(bindingHosts, port)
		{
			InitClass();
		}

		/// <summary>
		/// Creates an instance of this class listening at the given port using the given IP addresses.
		/// </summary>
		/// <param name="address">The address informations.</param>
		/// <param name="port">The port to listen at.</param>
		public SocketRadixConnectionRelayServer(IPAddress address, int port) : base(address, port)
		{
			InitClass();
		}

		/// <summary>
		/// Creates an instance of this class listening at the given port using the given IP addresses.
		/// </summary>
		/// <param name="addresses">The addresses informations.</param>
		/// <param name="port">The port to listen at.</param>
		public SocketRadixConnectionRelayServer(IPAddress[] addresses, int port) : base(addresses, port)
		{
			InitClass();
		}

		/// <summary>
		/// Creates an instance of this class listening at the given endpoint.
		/// </summary>
		/// <param name="endPoint">The endpoint to listen at.</param>
		public SocketRadixConnectionRelayServer(IPEndPoint endPoint) : base(endPoint)
		{
			InitClass();
		}

		/// <summary>
		/// Creates an instance of this class listening at the given endpoint.
		/// </summary>
		/// <param name="endPoints">The endpoints to listen at.</param>
		public SocketRadixConnectionRelayServer(IPEndPoint[] endPoints) : base(endPoints)
		{
			InitClass();
		}

		/// <summary>
		/// Initializes the instance of this class..
		/// </summary>
		private void InitClass()
		{
			// Accepted clients send a connection type first, and that value picks the relay
			// target.
			ReadConnectionType = true;
			EnableNagle = false;
			_relayTable = new RelayTableDictionary();
			// The default table starts locked, so it stays empty until a table built elsewhere is
			// assigned.
			_relayTable.Locked = true;
		}

		/// <summary>
		/// Gets or sets the relay table to follow when redirecting inner connections.
		/// </summary>
		public RelayTableDictionary RelayTable
		{
			get { return _relayTable; }
			set
			{
				if (value == null)
				{
					throw new ArgumentNullException("RelayTable");
				}

				// Serializes setters so two swaps cannot lock and unlock the tables in an
				// interleaved order.
				lock (this)
				{
					if (value != _relayTable)
					{
						RelayTableDictionary current = _relayTable;
						RelayTableDictionary newDictionary = value;

						// The new table is locked before it is published, so it cannot be edited
						// once connections start reading it.
						newDictionary.Locked = true;
						System.Threading.Interlocked.Exchange<RelayTableDictionary> (ref _relayTable, newDictionary);
						// The old table is unlocked only after the swap, so the caller can edit
						// and reuse it again.
						current.Locked = false;
					}
				}
			}
		}

		/// <summary>
		/// The relay table currently in use.
		/// </summary>
		private RelayTableDictionary _relayTable;

		/// <summary>
		/// Immediately exposes the server socket to a RelayConnection instance.
		/// </summary>
		protected override SocketRadixConnectionRelayServer.RelayConnection CreateServerConnection(ISocketStream socketStream, byte connectionType)
		{
			// See if the relay table contains a mapping for this connection
			HostEndPoint endPoint = RelayTable.GetRelayHostEndPoint(connectionType);
			// An unmapped type throws, which ends the accepted connection instead of relaying it.
			if (endPoint == null)
			{
				throw new ApplicationException("The connection cannot be relayed: unrecognized connection type.");
			}
			return new RelayConnection(this, socketStream.Stream, endPoint, connectionType);
		}

		/// <summary>
		/// Immediately exposes the server socket to a RelayConnection instance.
		/// </summary>
		protected override SocketRadixConnectionRelayServer.RelayConnection CreateServerConnection(ISocketStream socketStream, ConnectionTypeDescriptor connectionDescriptor)
		{
			// See if the relay table contains a mapping for this connection
			HostEndPoint endPoint = RelayTable.GetRelayHostEndPoint(connectionDescriptor.ConnectionID);
			// Descriptor lookups use only the descriptor GUID; the byte table is not consulted.
			if (endPoint == null)
			{
				throw new ApplicationException("The connection cannot be relayed: unrecognized descriptor id.");
			}
			return new RelayConnection(this, socketStream.Stream, endPoint, connectionDescriptor);
		}

		#region RelayConnection class

		/// <summary>
		/// Implements a relay entry for a multiplexing server of Radix connections.
		/// </summary>
		public class RelayConnection : ISocketConnection
		{
			#region Constructors

			/// <summary>
			/// This connection represents a connection relayed to a node through another relay point.
			/// </summary>
			/// <param name="owner">The relay server that owns this relay entry.</param>
			/// <param name="socketStream">The stream for which this relay point is intended.</param>
			/// <param name="relayEndpoint">The endpoint of the internal relay point.</param>
			/// <param name="connectionType">The type of connection to relay as byte.</param>
			internal RelayConnection(SocketRadixConnectionRelayServer owner, Stream socketStream, HostEndPoint relayEndpoint, byte connectionType)
			{
				_owner = owner;
				_socketStream = socketStream;
				_relayEndpoint = relayEndpoint;
				_connectionType = connectionType;
			}

			/// <summary>
			/// This connection represents a connection relayed to a node through another relay point.
			/// </summary>
			/// <param name="owner">The relay server that owns this relay entry.</param>
			/// <param name="socketStream">The stream for which this relay point is intended.</param>
			/// <param name="relayEndpoint">The endpoint of the internal relay point.</param>
			/// <param name="descriptor">The descriptor of the connection to relay.</param>
			internal RelayConnection(SocketRadixConnectionRelayServer owner, Stream socketStream, HostEndPoint relayEndpoint, ConnectionTypeDescriptor descriptor)
			{
				_owner = owner;
				_socketStream = socketStream;
				_relayEndpoint = relayEndpoint;
				// 255 marks the descriptor form; it is sent as the first byte, followed by the
				// serialized descriptor.
				_connectionType = 255;
				_descriptor = descriptor;
			}

			#endregion

			#region ISocketConnection Members

			/// <summary>
			/// ISocketConnection
			/// </summary>
			void ISocketConnection.Connect()
			{
				try
				{
					// Always IPv4, so a host that resolves only to IPv6 cannot be reached.
					Socket s = new Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp);
					try
					{
						// Uses the owning server's Nagle setting so both legs of the relay behave
						// alike.
						SocketRadixConnection.SetSocketOptions(s, _owner.EnableNagle);
						s.Connect(_relayEndpoint.Host, _relayEndpoint.Port);
						// The first bytes replay the client's handshake to the target, so the
						// target sees the same connection type or descriptor.
						if (_descriptor == null)
						{
							// A single byte either goes out whole or fails; anything other than 1
							// is treated as a socket error.
							if (s.Send(new byte[]{_connectionType}, SocketFlags.None) != 1)
							{
								throw new SocketException();
							}
						}
						else
						{
							// The false argument leaves the socket open when the stream is
							// dropped, so the socket can be handed to the relay point.
							NetworkStream ns = new NetworkStream(s, false);
							ns.WriteByte(_connectionType);
							SerializationWriter writer = new ELBEFEN.Dravimex.Coms.Serialization.BinarySerialization.BinaryWriter(ns);
							writer.WriteSerializableObject(_descriptor);
							// Flushed before relaying starts, so the descriptor reaches the target
							// ahead of any relayed data.
							ns.Flush();
						}
					}
					catch
					{
						// Only the outbound socket is closed here; the outer catch below closes
						// the client stream.
						s.Close();
						throw;
					}

					// Wrap the client's connection into a SocketRelayPoint
					SocketRelayPoint socketRelayPoint = new SocketRelayPoint(s, _owner.SocketAsyncEventArgsPool);
					// ...and the server's connection into a StreamRelayPoint
					StreamRelayPoint streamRelayPoint = new StreamRelayPoint(_socketStream);
					// Crete a middleware
					_relayHub = new RelayHub(socketRelayPoint, streamRelayPoint);
					// Subscribed before Start, so a hub that closes right away still closes this
					// connection.
					_relayHub.Closed += new EventHandler(_relayHub_Closed);
					_relayHub.Start();

					// Mark this connection as active
					_connected.Value = true;
				}
				catch
				{	// Mark this relay as closed.
					// Close raises Disconnected and closes the client stream before the exception
					// reaches the server.
					Close();
					throw;
				}
			}

			/// <summary>
			/// Called when the relay hub closes because of an error or the app calls to Close.
			/// </summary>
			private void _relayHub_Closed(object sender, EventArgs e)
			{	// In turn, close this relay point
				// A hub that closes for any reason also ends this server connection.
				Close();
			}

			/// <summary>
			/// ISocketConnection
			/// </summary>
			public void Disconnect()
			{
				Close();
			}

			/// <summary>
			/// Common code for connect and disconnect.
			/// </summary>
			private void Close()
			{
				try
				{
					// Close can run twice, from the hub's Closed event and from Disconnect, and
					// Disconnected fires each time.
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
				{}
				finally
				{
					// Handler exceptions are swallowed so Close can run inside event callbacks.
					try { if (_closed != null) { _closed(this, EventArgs.Empty); } }
					catch {}
				}
			}

			#region Disconnected

			/// <summary>
			/// ISocketConnection
			/// </summary>
			public event EventHandler Disconnected
			{
				add { _closed += value; }
				remove { _closed -= value; }
			}
			private EventHandler _closed;

			#endregion

			/// <summary>
			/// ISocketConnection
			/// </summary>
			PingResult ISocketConnection.Ping(TimeSpan timeout)
			{
				// Liveness is not probed for relayed connections.
				return PingResult.NotImplemented;
			}

			/// <summary>
			/// ISocketConnection
			/// </summary>
			public bool IsConnected
			{
				get { return _connected.Value; }
			}

			/// <summary>
			/// ISocketConnection
			/// </summary>
			public DateTime LastReceiveTime
			{
				// Throws if read before Connect has created the hub.
				get { return _relayHub.LastReceiveTime; }
			}

			/// <summary>
			/// ISocketConnection
			/// </summary>
			public DateTime LastSendTime
			{
				get { return _relayHub.LastSendTime; }
			}

			#endregion

			#region Data members

			/// <summary>
			/// The owner of this relay.
			/// </summary>
			private SocketRadixConnectionRelayServer _owner;
			/// <summary>
			/// The socket stream for which to create this relay.
			/// </summary>
			private Stream _socketStream;
			/// <summary>
			/// The relay that will provide services to this instance.
			/// </summary>
			private HostEndPoint _relayEndpoint;
			/// <summary>
			/// The type of the connection as a byte.
			/// </summary>
			private byte _connectionType;
			/// <summary>
			/// The connection descriptor (only if a descriptor was used for this connection).
			/// </summary>
			private ConnectionTypeDescriptor _descriptor;
			/// <summary>
			/// Indicates if Connect has been called already.
			/// </summary>
			private TSBool _connected;
			/// <summary>
			/// The middle-ware between socket and stream.
			/// </summary>
			private RelayHub _relayHub;

			#endregion
		}

		#endregion

		#region RelayTableDictionary class

		/// <summary>
		/// Exposes a list of mappings of connection type to a relay host and endpoint.
		/// </summary>
		/// <remarks>
		/// The type of the connection is marked in the first byte sent by the client after
		/// connecting. Setting a connection type to point - as a string - to a IP:Port pair 
		/// (where IP is the IPv4 representation of the remote endpoint) will redirect all 
		/// requests with that connection type to the given endpoint. In other words, the 
		/// endpoint you configure serves as a remote endpoint for this server, which 
		/// will relay the connection to it whenever such a connection type is requested.
		/// </remarks>
		public class RelayTableDictionary
		{
			/// <summary>
			/// Removes all relay mappings.
			/// </summary>
			public void Clear()
			{
				// Editing a table that is in use throws; swap in a new table through RelayTable
				// instead.
				CheckLockBeforeEdit();
				_hostRelays.Clear();
				_descriptorHostRelays.Clear();
			}

			/// <summary>
			/// Adds of modifies a host relay for a given type of connection.
			/// </summary>
			/// <param name="connectionType">Connection type as byte.</param>
			/// <param name="endPoint">The relay endpoint.</param>
			public void SetRelay(byte connectionType, HostEndPoint endPoint)
			{
				CheckLockBeforeEdit();
				// The indexer overwrites any existing mapping, so setting a type twice keeps the
				// last endpoint.
				_hostRelays[connectionType] = endPoint;
			}

			/// <summary>
			/// Outputs the relay endpoint mapping for the given connection type.
			/// </summary>
			/// <param name="connectionType">The connection type to fetch a mapping for.</param>
			/// <returns>The host endpoint if found; null otherwise.</returns>
			public HostEndPoint GetRelayHostEndPoint(byte connectionType)
			{
				HostEndPoint endPoint;
				
				if (_hostRelays.TryGetValue(connectionType, out endPoint))
				{
					return endPoint;
				}
				return null;
			}


			/// <summary>
			/// Adds of modifies a host relay for a given connection descriptor.
			/// </summary>
			/// <param name="descriptorId">The Radix descriptor to relay.</param>
			/// <param name="endPoint">The relay endpoint.</param>
			public void SetRelay(Guid descriptorId, HostEndPoint endPoint)
			{
				CheckLockBeforeEdit();
				_descriptorHostRelays[descriptorId] = endPoint;
			}

			/// <summary>
			/// Outputs the relay endpoint mapping for the given connection descriptor.
			/// </summary>
			/// <param name="descriptorId">The descriptor ID to fetch a mapping for.</param>
			/// <returns>The host endpoint if found; null otherwise.</returns>
			public HostEndPoint GetRelayHostEndPoint(Guid descriptorId)
			{
				HostEndPoint endPoint;
				
				if (_descriptorHostRelays.TryGetValue(descriptorId, out endPoint))
				{
					return endPoint;
				}
				return null;
			}

			/// <summary>
			/// Ensures edition is possible; throws InvalidOperationException if editing is not allowed.
			/// </summary>
			private void CheckLockBeforeEdit()
			{
				// Lookups do not check the lock, so reads work on the active table while edits are
				// refused.
				if (_locked.Value)
				{
					throw new InvalidOperationException("The relay table has been locked.");
				}
			}

			/// <summary>
			/// Locks or unlocks the table.
			/// </summary>
			internal bool Locked
			{
				get { return _locked.Value; }
				set { _locked.Value = value; }
			}



			#region Data members

			/// <summary>
			/// The lock is a TSBool flag that the server's RelayTable setter turns on and off.
			/// </summary>
			TSBool _locked;
			/// <summary>
			/// This dictionary holds byte to endpoint mappings.
			/// </summary>
			private Dictionary<byte, HostEndPoint> _hostRelays = new Dictionary<byte,HostEndPoint>();
			/// <summary>
			/// This dictionary holds descriptor to endpoint mappings.
			/// </summary>
			private Dictionary<Guid, HostEndPoint> _descriptorHostRelays = new Dictionary<Guid, HostEndPoint>();

			#endregion

		}

		#endregion

		#region HostEndpoint class

		/// <summary>
		/// This class exposes an endpoint of a host that will serve as a relay for a connection.
		/// </summary>
		public class HostEndPoint
		{
			/// <summary>
			/// Initializes the endpoint using the given host and port.
			/// </summary>
			/// <param name="host">The host name or IP address (v4 only).</param>
			/// <param name="port">The port to which to connect.</param>
			public HostEndPoint(string host, int port)
			{
				// The host cannot be checked for format here; a bad name fails only when Connect
				// resolves it.
				if (string.IsNullOrEmpty(host))
				{
					throw new ArgumentException("Host");
				}
				// Zero and negative ports are rejected; there is no upper bound check, so 70000
				// passes here.
				if (port <= 0)
				{
					throw new ArgumentNullException("Port");
				}
				Host = host;
				Port = port;
			}

			/// <summary>
			/// The host name or IP address (v4 only).
			/// </summary>
			public readonly string Host;
			/// <summary>
			/// The port to which to connect.
			/// </summary>
			public readonly int Port;
		}

		#endregion

	}
}
