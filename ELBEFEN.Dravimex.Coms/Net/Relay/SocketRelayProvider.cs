using System.Net;
using System.Net.Sockets;

namespace ELBEFEN.Dravimex.Coms.Net.Relay
{
	/// <summary>
	/// Provides relay services based on socket connections.
	/// </summary>
	public class SocketRelayProvider : IRelayPointProvider
	{
		/// <summary>
		/// Open a connection to the given server over IPv4.
		/// </summary>
		/// <param name="endPoint">The IPv4 endpoint to connect to.</param>
		/// <param name="enableNagle">True to enable Nagle algorithm, false otherwise.</param>
		public SocketRelayProvider(IPEndPoint endPoint, bool enableNagle)
		{
			_endPoint = endPoint;
			_enableNagle = enableNagle;
		}

		/// <summary>
		/// Open a connection to the given server over IPv4.
		/// </summary>
		/// <param name="host">The host to connect to (may be an IPv4 address or a DNS name).</param>
		/// <param name="port">The port to use.</param>
		/// <param name="enableNagle">True to enable Nagle algorithm, false otherwise.</param>
		public SocketRelayProvider(string host, int port, bool enableNagle)
		{
			_host = host;
			_port = port;
			_enableNagle = enableNagle;
		}

		#region IRelayPointProvider

		/// <summary>
		/// Creates a relay point over a Socket.
		/// </summary>
		/// <returns>A new socket-based relay point instance.</returns>
		public RelayPoint OpenRelayPoint()
		{
			// A given IPEndPoint takes priority; otherwise host and port are resolved on each
			// call.
			if (_endPoint != null)
			{
				// Each call opens a new connection, so every caller gets its own socket.
				return new SocketRelayPoint(_endPoint, _enableNagle);
			}
			return new SocketRelayPoint(_host, _port, _enableNagle);
		}

		#endregion

		#region Data members

		private IPEndPoint _endPoint;
		private string _host;
		private int _port;
		private bool _enableNagle;

		#endregion
	}
}
