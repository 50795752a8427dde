namespace ELBEFEN.Dravimex.Coms.Net
{
	using System;
	using System.IO;
	using System.Net;
	using System.Net.Security;
	using System.Net.Sockets;
	using System.Runtime.CompilerServices;
	using System.Threading;
	using System.Collections.Generic;
	using Microsoft.Win32;
	using ELBEFEN.Dravimex.Coms.Serialization;
	using ELBEFEN.Dravimex.Coms.Serialization.BinarySerialization;

	/// <summary>
	/// Base class for socket based connection.
	/// </summary>
	public class SocketRadixConnection : StreamBasedRadixConnection, ISocketConnection
	{
		#region Url Query Commands Management
		private delegate void SetUrlQueryCommandHandler(SocketRadixConnection connection, string command, string value);

		private class UrlQueryCommand
		{
			protected readonly Dictionary<string, SetUrlQueryCommandHandler> ValueSetHandlers;

			public UrlQueryCommand(Dictionary<string, UrlQueryCommand> urlQueryCommandRegistrar, string[] commands)
			{
				foreach (string cmd in commands)
				{
					urlQueryCommandRegistrar.Add(cmd, this);
				}

				ValueSetHandlers = new Dictionary<string, SetUrlQueryCommandHandler>(StringComparer.OrdinalIgnoreCase);
			}

			/// <summary>
			/// The value is matched case-insensitively against the registered values. A value that
			/// matches nothing leaves the connection setting unchanged.
			/// </summary>
			public virtual void HandleCommand(SocketRadixConnection connection,  string command, string value)
			{
				SetUrlQueryCommandHandler handler;
				if (ValueSetHandlers.TryGetValue(value, out handler))
				{
					handler(connection, command, value);
				}
			}
			/// <summary>
			/// Registering the same value twice throws. Within one command, every value must be
			/// unique.
			/// </summary>
			protected void SetValueHandler(string value, SetUrlQueryCommandHandler handler)
			{
				ValueSetHandlers.Add(value, handler);
			}

			protected void SetValuesHandler(string[] values, SetUrlQueryCommandHandler handler)
			{
				foreach (string value in values)
				{
					SetValueHandler(value, handler);
				}
			}
		}

		private class CompressionUrlQueryCommand : UrlQueryCommand
		{
			public CompressionUrlQueryCommand(Dictionary<string, UrlQueryCommand> urlQueryCommandRegistrar) : base(urlQueryCommandRegistrar, new string[] { "compression" })
			{
				SetValuesHandler(new string[] {"1", "on", "true", "yes"}, new SetUrlQueryCommandHandler(SetCompressionTrue));
				SetValuesHandler(new string[] {"0", "off", "false", "no"}, new SetUrlQueryCommandHandler(SetCompressionFalse));
			}

			private void SetCompressionTrue(SocketRadixConnection connection, string command, string value)
			{
				connection.Compressed = true;
			}

			private void SetCompressionFalse(SocketRadixConnection connection, string command, string value)
			{
				connection.Compressed = false;
			}
		}

		private class SslUrlQueryCommand : UrlQueryCommand
		{
			public SslUrlQueryCommand(Dictionary<string, UrlQueryCommand> urlQueryCommandRegistrar) : base(urlQueryCommandRegistrar, new string[] { "sslmode", "ssl", "encryption" })
			{
				SetValuesHandler(new string[] {"off", "none", "false", "no"}, new SetUrlQueryCommandHandler(SetSslModeNone));
				SetValuesHandler(new string[] {"standard", "full", "on", "true", "yes"}, new SetUrlQueryCommandHandler(SetSslModeStandard));
				// "encryption" is both a command name and a value. For example,
				// "encryption=encryption" selects EncryptionOnly.
				SetValuesHandler(new string[] {"encryptiononly", "encryption", "trustremotecertificate", "trusted"}, new SetUrlQueryCommandHandler(SetSslModeEncryptionOnly));
				// Any of these SSL command names with the value "pki" sets PKIMode rather than
				// SSLMode, and SSLMode stays as it was.
				SetValuesHandler(new string[] {"pki", "pkimode"}, new SetUrlQueryCommandHandler(SetPkiModeFull));
			}

			private void SetSslModeNone(SocketRadixConnection connection, string command, string value)
			{
				connection.SSLMode = SSLMode.None;
			}

			private void SetSslModeStandard(SocketRadixConnection connection, string command, string value)
			{
				connection.SSLMode = SSLMode.Standard;
			}
			
			private void SetSslModeEncryptionOnly(SocketRadixConnection connection, string command, string value)
			{
				connection.SSLMode = SSLMode.EncryptionOnly;
			}

			private void SetPkiModeFull(SocketRadixConnection connection, string command, string value)
			{
				connection.PKIMode = PKIMode.AuthenticateAndEncrypt;
			}
		}

		private class PkiUrlQueryCommand : UrlQueryCommand
		{
			public PkiUrlQueryCommand(Dictionary<string, UrlQueryCommand> urlQueryCommandRegistrar) : base(urlQueryCommandRegistrar, new string[] { "pki" })
			{
				SetValuesHandler(new string[] { "off", "none", "false", "no" }, new SetUrlQueryCommandHandler(SetPkiModeNone));
				SetValuesHandler(new string[] { "standard", "full", "on", "true", "yes", "AuthenticationAndEncryption", "authAndEncrypt", "AuthenticateAndEncrypt" }, new SetUrlQueryCommandHandler(SetPkiModeAuthenticationAndEncryption));
				SetValuesHandler(new string[] { "AuthenticationOnly", "noencryption", "auth", "authonly", "AuthenticateOnly" }, new SetUrlQueryCommandHandler(SetPkiModeAuthenticationOnly));
			}

			private void SetPkiModeNone(SocketRadixConnection connection, string command, string value)
			{
				connection.PKIMode = PKIMode.None;
			}
			
			private void SetPkiModeAuthenticationAndEncryption(SocketRadixConnection connection, string command, string value)
			{
				connection.PKIMode = PKIMode.AuthenticateAndEncrypt;
			}

			private void SetPkiModeAuthenticationOnly(SocketRadixConnection connection, string command, string value)
			{
				connection.PKIMode = PKIMode.AuthenticateOnly;
			}
		}

		private class TrustedCertificateUrlQueryCommand : UrlQueryCommand
		{
			public TrustedCertificateUrlQueryCommand(Dictionary<string, UrlQueryCommand> urlQueryCommandRegistrar) : base(urlQueryCommandRegistrar, new string[] { "trustedcertificate", "trustedcertificates", "trustedcert", "trustedcerts" })
			{
			}

			/// <summary>
			/// The value is a list of base64 certificates separated by ';' or ','. Empty entries,
			/// such as one left by a trailing separator, are skipped. An invalid base64 entry
			/// throws FormatException out of the constructor. Certificates that were already added
			/// stay added.
			/// </summary>
			public override void HandleCommand(SocketRadixConnection connection, string command, string value)
			{
				foreach (string certString in value.Split(';', ','))
				{
					if (!string.IsNullOrEmpty(certString))
					{
						connection.TrustedPKICertificates.Add(PKI.Certificate.FromByteArray(Convert.FromBase64String(certString)));
					}
				}
			}
		}

		private static Dictionary<string, UrlQueryCommand> _urlQueryCommands;

		/// <summary>
		/// The check and the publish are not locked together, so two threads can both build a
		/// table. The built table is complete before Interlocked.Exchange publishes it, so readers
		/// never see a partly filled dictionary. The two tables are equal, and whichever one lands
		/// last simply replaces the other.
		/// </summary>
		private static void EnsureUrlQueryCommandsPopulated()
		{
			if (_urlQueryCommands == null)
			{
				Dictionary<string, UrlQueryCommand> urlCommands = new Dictionary<string, UrlQueryCommand>(StringComparer.OrdinalIgnoreCase);

				// Each constructor registers itself under its own command names. Those names must
				// not overlap across commands, because Dictionary.Add throws on a duplicate key.
				// "pki" appears only as a value of the ssl command, never as a second command
				// name.
				new CompressionUrlQueryCommand(urlCommands);
				new SslUrlQueryCommand(urlCommands);
				new PkiUrlQueryCommand(urlCommands);
				new TrustedCertificateUrlQueryCommand(urlCommands);

				Interlocked.Exchange<Dictionary<string, UrlQueryCommand>>(ref _urlQueryCommands, urlCommands);
			}
		}

		/// <summary>
		/// Unknown setting names and unknown values are ignored silently. This relies on the table
		/// being populated, which every URL-based constructor does before it parses.
		/// </summary>
		private static void SetUrlQueryCommand(SocketRadixConnection connection, string command, string value)
		{
			UrlQueryCommand cmd;
			if (_urlQueryCommands.TryGetValue(command, out cmd))
			{
				cmd.HandleCommand(connection, command, value);
			}
		}
		#endregion

		/// <summary>
		/// Reserved connection type values.
		/// </summary>
		public static class ReservedConnectionTypes
		{
			/// <summary>
			/// Must be the higher 8-bit number
			/// </summary>
			public const byte ConnectionTypeDescriptor = 255;
		}

		/// <summary>
		/// URI scheme used for client connections.
		/// </summary>
		public const string DefaultUriScheme = "tcp";

		/// <summary>
		/// URI scheme used for server-authenticated client connections.
		/// </summary>
		public const string SecureUriScheme = "tcps";

		/// <summary>
		/// URI scheme used for client connections to be encrypted only.
		/// </summary>
		public const string EncryptionOnlySecureUriScheme = "tcpes";


		private Uri _url;
		private Socket _remoteConnection;
		private ISocketStream _socketStream;
		private ConnectionTypeDescriptor _connDescriptor;
		private int _connectionType;
		private string _clientUrl;
		private const int DefaultSendTimeoutMinutes = 10;

		/// <summary>
		/// 255 is reserved. It tells the host that a serialized ConnectionTypeDescriptor follows
		/// the type byte, so callers may not pass it as an ordinary type.
		/// </summary>
		private static int ValidateConnectionType(byte connectionType)
		{
			if (connectionType == ReservedConnectionTypes.ConnectionTypeDescriptor)
				throw new InvalidOperationException("The connection type specified is used internally.");

			return connectionType;
		}

		/// <summary>
		/// The send timeout is 10 minutes, which is 600000 ms. Blocking is required because the
		/// streams in this class read and write the socket synchronously.
		/// </summary>
		internal static void SetSocketOptions(Socket socket, bool enableNagle)
		{
			socket.SendTimeout = Convert.ToInt32(TimeSpan.FromMinutes(DefaultSendTimeoutMinutes).TotalMilliseconds);
			socket.SendBufferSize = 10240;
			socket.Blocking = true;
			socket.NoDelay = !enableNagle;
		}

		/// <summary>
		/// Returns a stream to be used for communication for a given socket.
		/// </summary>
		/// <param name="socket">The socket whose stream to be returned.</param>
		/// <returns></returns>
		public static Stream CreateSocketStream(Socket socket)
		{
			// Falls back to the plain SocketStream if the enhanced stream cannot be created on
			// this platform.
			if (Utils.IsGreaterThanWindows2K)
			{
				try
				{
					return CreateEnhancedSocketStream(socket);
				}
				catch
				{
					// enhanced socket is not supported, default to standard socket stream
				}
			}
			return new SocketStream(socket);
		}

		/// <summary>
		/// Returns a stream to be used for communication for a given socket (optimized for .NET 2).
		/// </summary>
		/// <param name="socket">The socket whose stream to be returned.</param>
		/// <returns></returns>
		[MethodImpl(MethodImplOptions.NoInlining)]
		internal static Stream CreateEnhancedSocketStream(Socket socket)
		{
			return new EnhancedSocketStream(socket);
		}

		/// <summary>
		/// Initializes the connection with a given URL.
		/// </summary>
		/// <param name="connectionDescriptor">The component for which to create the connection.</param>
		/// <param name="url">The URL.</param>
		public SocketRadixConnection(ConnectionTypeDescriptor connectionDescriptor, string url)
			: this(connectionDescriptor.ApplicationName, new Uri(url), ReservedConnectionTypes.ConnectionTypeDescriptor, connectionDescriptor)
		{ }

		/// <summary>
		/// Initializes the connection with a given URL.
		/// </summary>
		/// <param name="connectionDescriptor">The component for which to create the connection.</param>
		/// <param name="url">The URL.</param>
		public SocketRadixConnection(ConnectionTypeDescriptor connectionDescriptor, Uri url)
			: this(connectionDescriptor.ApplicationName, url, ReservedConnectionTypes.ConnectionTypeDescriptor, connectionDescriptor)
		{ }

		/// <summary>
		/// Initializes the connection with a given URL.
		/// </summary>
		/// <param name="applicationName">The component name.</param>
		/// <param name="hostUri">The connection URL.</param>
		public SocketRadixConnection(string applicationName, string hostUri) : this(applicationName, new Uri(hostUri))
		{ }

		/// <summary>
		/// Initializes the connection with a given URL and override local connection type byte with a given value.
		/// </summary>
		/// <param name="applicationName">The component name.</param>
		/// <param name="hostUri">The connection URL.</param>
		/// <param name="connectionType">Connection type byte.</param>
		public SocketRadixConnection(string applicationName, string hostUri, byte connectionType) : this(applicationName, new Uri(hostUri), ValidateConnectionType(connectionType), null)
		{ }

		/// <summary>
		/// Initializes the connection with a given URL.
		/// </summary>
		/// <param name="applicationName">The name of the component.</param>
		/// <param name="url">The URL to use for connection.</param>
		public SocketRadixConnection(string applicationName, Uri url) : this(applicationName, url, -1, null)
		{ }

		/// <summary>
		/// Initializes the connection with a given URL and override local connection type byte with a given value.
		/// </summary>
		/// <param name="applicationName">The name of the component.</param>
		/// <param name="url">The URL to use for connection.</param>
		/// <param name="connectionType">Connection type byte.</param>
		public SocketRadixConnection(string applicationName, Uri url, byte connectionType) : this(applicationName, url, ValidateConnectionType(connectionType), null)
		{ }

		/// <summary>
		/// Order matters here: the URL scheme sets SSLMode first, and the query settings parsed
		/// below run afterwards, so an "ssl=off" query turns off the TLS that a "tcps" scheme
		/// switched on. A query can also set PKIMode, which the scheme never touches.
		/// </summary>
		private SocketRadixConnection(string applicationName, Uri url, int connectionType, ConnectionTypeDescriptor connDescriptor) : base(applicationName, true)
		{
			_url = url;
			_connectionType = connectionType;
			_connDescriptor = connDescriptor;

			if (_url.Scheme.Equals(SecureUriScheme, StringComparison.OrdinalIgnoreCase))
			{
				SSLMode = SSLMode.Standard;
			}
			else if (_url.Scheme.Equals(EncryptionOnlySecureUriScheme, StringComparison.OrdinalIgnoreCase))
			{
				SSLMode = SSLMode.EncryptionOnly;
			}

			EnsureUrlQueryCommandsPopulated();
			
			if (!string.IsNullOrEmpty(_url.PathAndQuery))
			{
				// parse query string
				string query = _url.PathAndQuery.TrimStart('/').TrimStart('?');

				// Pairs with no '=' are skipped without error. Names are trimmed and lowercased,
				// and values are only trimmed. For example, "?Compression=On&ssl" gives one
				// setting, ("compression", "On"). A repeated name runs again, so the last value
				// for it wins.
				foreach (string cmdString in query.Split('&'))
				{
					int idx = cmdString.IndexOf('=');
					if (idx != -1)
					{
						string command = cmdString.Substring(0, idx).Trim().ToLower();
						string value = cmdString.Substring(idx + 1).Trim();
						OnSetUrlQuerySetting(command, value);
					}
				}
			}
		}

		/// <summary>
		/// Initializes the connection with an existing stream.
		/// </summary>
		/// <param name="socketStream">The existing socket stream.</param>
		/// <param name="owner">The object owning the connection.</param>
		public SocketRadixConnection(ISocketStream socketStream, IRadixConnectionOwner owner)
			: base(false, owner)
		{
			_socketStream = socketStream;
			_remoteConnection = _socketStream.Socket;
		}

		/// <summary>
		/// Processes a single name-value setting of the connection string.
		/// </summary>
		/// <param name="settingName">The setting name.</param>
		/// <param name="value">The value.</param>
		/// <remarks>This method could be overriden to provide support for additional URL settings (e.g., connection type, etc).</remarks>
		protected virtual void OnSetUrlQuerySetting(string settingName, string value)
		{
			SetUrlQueryCommand(this, settingName, value);
		}

		/// <summary>
		/// Connects to remote host.
		/// </summary>
		protected override void OnConnect(ConnectionContext connectionContext)
		{
			// An existing stream is handed over only once. Clearing it means a later connect goes
			// down the host path, which reuses _remoteConnection.
			if (_socketStream != null)
			{
				// process open existing connection
				connectionContext.ConnectionState = _socketStream.Stream;
				_socketStream = null;
			}
			else if (IsHostConnection)
			{
				connectionContext.ConnectionState = OnCreateSocketStream(_remoteConnection);
			}
			else
			{
				Stream connectionStream = null;
				// Only IPv4 is used. Host names are resolved to IPv4 addresses.
				_remoteConnection = new Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp);
				
				try
				{
					// Options must be applied before Connect so the send timeout and Nagle setting
					// take effect for the handshake bytes.
					InitClient(_remoteConnection);
					_remoteConnection.Connect(_url.Host, _url.Port);

					// Create a stream.
					connectionStream = OnCreateSocketStream(_remoteConnection);

					// If _connectionType < 0, no connection type byte is sent.
					if (_connectionType >= 0)
					{
						// Send designation byte to establish connection context on the host (of this new connection).
						connectionStream.WriteByte((byte)_connectionType);

						// If connectionType type is reserved ReservedConnectionTypes.ConnectionTypeDescriptor, then send the ConnectionDescriptor.
						if (_connectionType == ReservedConnectionTypes.ConnectionTypeDescriptor)
						{
							// The host reads the descriptor right after the 255 byte, so the two
							// must be written in this order and flushed together.
							SerializationWriter writer = new Serialization.BinarySerialization.BinaryWriter(connectionStream);
							writer.WriteSerializableObject(_connDescriptor);
						}

						connectionStream.Flush();
					}
				}
				catch
				{
					// Close is done on a best-effort basis so that the original exception is the
					// one rethrown.
					try
					{
						_remoteConnection.Close();
					}
					catch { }
					throw;
				}

				connectionContext.ConnectionState = connectionStream;
			}

			base.OnConnect(connectionContext);
		}

		/// <summary>
		/// Writes the client information.
		/// </summary>
		/// <param name="writer">The writer of a serialization stream.</param>
		protected override void OnWriteClientInfo(SerializationWriter writer)
		{
			base.OnWriteClientInfo(writer);

			// Remote versions before 6 do not expect the URL field. Writing it would misalign the
			// rest of the client info. A null URL is still written so the field is always present.
			if (RemoteConnectionVersion >= 6)
			{
				if (_url == null)
				{
					writer.WriteString(null);
				}
				else
				{
					writer.WriteString(_url.ToString());
				}
			}
		}

		/// <summary>
		/// Reads client information.
		/// </summary>
		/// <param name="reader">The reader of a serialization stream.</param>
		protected override void OnReadClientInfo(SerializationReader reader)
		{
			base.OnReadClientInfo(reader);

			// This must mirror OnWriteClientInfo on the other side, including the version gate.
			// Otherwise the reads fall out of step with what was written.
			if (RemoteConnectionVersion >= 6)
			{
				_clientUrl = reader.ReadString();
			}
		}

		/// <summary>
		/// Customize the socket stream parameters.
		/// </summary>
		/// <param name="socket">The socket to create the stream from.</param>
		/// <returns></returns>
		protected virtual Stream OnCreateSocketStream(Socket socket)
		{
			// Create a stream.
			return CreateSocketStream(socket);
		}

		/// <summary>
		/// Applies the socket options to the client socket.
		/// </summary>
		private void InitClient(Socket client)
		{
			SetSocketOptions(client, EnableNagle);
		}

		/// <summary>
		/// Gets a value indicating whether the socket connection is connected.
		/// </summary>
		/// <value></value>
		public override bool IsConnected
		{
			get
			{
				// This also requires a socket, so a base-level connected state alone is not enough
				// for it to report connected.
				return base.IsConnected && _remoteConnection != null;
			}
		}

		/// <summary>
		/// URL of the remote connection host.
		/// </summary>
		public Uri RemoteHostUrl
		{
			get { return _url; }
		}

		/// <summary>
		/// Gets the socket instance of a communication on remote side.
		/// </summary>
		public System.Net.Sockets.Socket RemoteConnection
		{
			get { return _remoteConnection; }
		}

		/// <summary>
		/// Gets the host name.
		/// </summary>
		/// <value>The name of the host.</value>
		protected override string RemoteHostName
		{
			get
			{ 
				if (_url != null)
				{
					return _url.Host;
				}
				return base.RemoteHostName;
			}
		}

		/// <summary>
		/// IP address of the remote host.
		/// </summary>
		public IPAddress RemoteAddress
		{
			get
			{
				try
				{
					// A local copy guards against the field changing between the null check and
					// its use. Errors such as a disposed socket yield IPAddress.None.
					Socket socket = _remoteConnection;
					if (socket != null)
					{
						return ((IPEndPoint)socket.RemoteEndPoint).Address;
					}
				}
				catch { }
				return IPAddress.None;
			}
		}

		/// <summary>
		/// The URL reported by the remote client, or null if none was received.
		/// </summary>
		public string ClientUrl
		{
			get { return _clientUrl; }
		}

		/// <summary>
		/// Gets a value indicating whether to enable Nagle algorithm when initializing the connection.
		/// </summary>
		/// <value><c>true</c> to enable Nagle algorithm, or <c>false</c> to disable the algorithm.</value>
		protected virtual bool EnableNagle
		{
			get
			{
				return Owner != null && Owner.EnableNagle;
			}
		}
	}
}
