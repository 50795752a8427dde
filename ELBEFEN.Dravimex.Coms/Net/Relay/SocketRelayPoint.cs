using System;
using System.Net;
using System.Net.Sockets;

namespace ELBEFEN.Dravimex.Coms.Net.Relay
{
	/// <summary>
	/// This class provides a socket-based implementation for <see cref="RelayPoint"/> based
	/// on the standard .NET base classes for data receipt and transmission.
	/// </summary>
	public class SocketRelayPoint : RelayPoint
	{
		#region Constructors

		/// <summary>
		/// Initializes this instance using the given socket.
		/// </summary>
		/// <param name="socket">The socket to use in this point.</param>
		public SocketRelayPoint(Socket socket) : this(socket, null)
		{}

		/// <summary>
		/// Initializes this instance using the given socket asynchronous event argument pool.
		/// </summary>
		/// <param name="socket">The socket to use in this point.</param>
		/// <param name="socketEventArgsPool">The pool from which to pull socket asynchronous event arguments.</param>
		internal SocketRelayPoint(Socket socket, EnhancedSocketEventArgPool socketEventArgsPool)
		{
			// The relay point takes over the socket and closes it in Dispose.
			_socket = socket;

			// ReceiveAsync is tried first; if it cannot be set up, the constructor falls back to
			// BeginReceive.
			if (Utils.IsGreaterThanWindows2K)
			{
				try
				{
					_impl = new EnhancedRelayImpl(this, socketEventArgsPool);
				}
				catch
				{}
			}
			if (_impl == null)
			{
				_impl = new StandardRelayImpl(this);
			}
		}

		#region Socket opening helpers

		/// <summary>
		/// Helper method for opening a socket for a connection.
		/// </summary>
		private static Socket Open(IPEndPoint endPoint, bool enableNagle)
		{
			// Always IPv4, so IPv6 endpoints cannot be used.
			Socket socket = new Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp);
			try
			{
				SocketRadixConnection.SetSocketOptions(socket, enableNagle);
				socket.Connect(endPoint);
			}
			catch
			{
				// Closing on failure keeps a socket from leaking when Connect throws.
				socket.Close();
				throw;
			}
			return socket;
		}

		/// <summary>
		/// Helper method for opening a socket for a connection.
		/// </summary>
		private static Socket Open(string host, int port, bool enableNagle)
		{
			Socket socket = new Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp);
			try
			{
				SocketRadixConnection.SetSocketOptions(socket, enableNagle);
				socket.Connect(host, port);
			}
			catch
			{
				socket.Close();
				throw;
			}
			return socket;
		}

		#endregion


		/// <summary>
		/// Constructor that creates this instance by opening a socket to the given endpoint.
		/// </summary>
		/// <param name="endPoint">The endpoint to connect to.</param>
		/// <param name="enableNagle">True to enable Nagle's algorithm, false to disable it.</param>
		public SocketRelayPoint(IPEndPoint endPoint, bool enableNagle) : this(Open(endPoint, enableNagle))
		{}

		/// <summary>
		/// Constructor that creates this instance by opening a socket to the given host.
		/// </summary>
		/// <param name="host">The host to connect to (can be IPv4 or DNS name).</param>
		/// <param name="port">The port to use.</param>
		/// <param name="enableNagle">True to enable Nagle's algorithm, false to disable it.</param>
		public SocketRelayPoint(string host, int port, bool enableNagle) : this(Open(host, port, enableNagle))
		{}

		#endregion

		#region Properties

		/// <summary>
		/// Gets the internal socket of this instance.
		/// </summary>
		public Socket Socket
		{
			get { return _socket; }
		}

		#endregion

		#region Receipt implementation

		/// <summary>
		/// Called when the base class calls Start
		/// </summary>
		protected internal override void BeginReceiving()
		{
			_impl.BeginReceiving();
		}

		/// <summary>
		/// Subclass-internal callback called when data is received.
		/// </summary>
		/// <param name="buffer">The buffer containing the received data.</param>
		/// <param name="offset">Offset in buffer that indicates begining of the received information.</param>
		/// <param name="length">Size of data received in the buffer.</param>
		private void InternalDataReceived(byte[] buffer, int offset, int length)
		{
			// Zero bytes means the peer shut down its side, so the point closes rather than
			// passing on an empty block.
			if (length == 0)
			{
				Close();
				return;
			}
			OnDataReceived(buffer, offset, length);
		}


		#endregion

		#region Transmission implementation

		/// <summary>
		/// Called when the base class wants to write data.
		/// </summary>
		/// <param name="buffer">Buffer with data to write.</param>
		/// <param name="offset">Offset at which to start the transmission process.</param>
		/// <param name="length">Amount of data, in bytes, to transmit.</param>
		protected override void OnSendData(byte[] buffer, int offset, int length)
		{
			// A blocking send: the calling thread waits until the data is handed to the socket.
			_socket.Send(buffer, offset, length, SocketFlags.None);
		}


		#endregion

		#region Disposal

		/// <summary>
		/// See base class
		/// </summary>
		protected override void Dispose(bool disposing)
		{
			try
			{
				try
				{
					// Stops receiving before the socket is closed; the finally closes the socket
					// even if that step throws.
					_impl.Dispose();
				}
				finally
				{
					_socket.Close();
				}
			}
			finally
			{
				base.Dispose(disposing);
			}
		}

		/// <summary>
		/// Disconnects the socket, ignoring any error.
		/// </summary>
		private void DisconnectSocket()
		{
			try
			{
				_socket.Disconnect(false);
			}
			catch
			{}
		}

		#endregion

		#region Behavior switching implementation classes

		private abstract class Implementation
		{
			public abstract void BeginReceiving();
			public abstract void Dispose();
		}

		/// <summary>
		/// For systems newer than Windows 2000, this class provides socket receipt 
		/// implementation using ReceiveAsync.
		/// </summary>
		private class EnhancedRelayImpl : Implementation, EnhancedSocketAsyncEventArgs.ICompletedListener
		{
			private SocketRelayPoint _owner;
			private EnhancedSocketAsyncEventArgs _asyncEvent;
			/// <summary>
			/// A private args object is disposed on shutdown, while a pooled one is only returned
			/// to the pool.
			/// </summary>
			private bool _isOwnerOfReceiveAsyncArgs;

			public EnhancedRelayImpl(SocketRelayPoint owner, EnhancedSocketEventArgPool socketEventArgsPool)
			{
				_owner = owner;
				// No pool means a private args object is created and owned by this instance.
				if (socketEventArgsPool == null)
				{
					_asyncEvent = new EnhancedSocketAsyncEventArgs();
					_isOwnerOfReceiveAsyncArgs = true;
				}
				else
				{
					_asyncEvent = socketEventArgsPool.GetFreeItem();
				}
				_asyncEvent.Listener = this;
			}

			public override void BeginReceiving()
			{
				BeginReceiving(_asyncEvent);
			}

			#region ICompletedListener

			void EnhancedSocketAsyncEventArgs.ICompletedListener.AsyncCompleted(EnhancedSocketAsyncEventArgs e)
			{
				ReceiveAsyncCompleted(e, true);
			}

			#endregion

			
			/// <summary>
			/// Called when ReceiveAsync completes asynchronously.
			/// </summary>
			/// <param name="e">Event argument object.</param>
			/// <param name="callBeginReceiving">True to call again.</param>
			/// <returns>
			/// True if the operation is synchronous and it should continue.
			/// </returns>
			private bool ReceiveAsyncCompleted(EnhancedSocketAsyncEventArgs e, bool callBeginReceiving)
			{
				// A zero-byte success still reaches InternalDataReceived, which closes the point;
				// returning false then ends the loop.
				if (e.SocketError == SocketError.Success)
				{
					_owner.InternalDataReceived(e.Buffer, e.Offset, e.BytesTransferred);
					if (e.BytesTransferred > 0)
					{
						// On the synchronous path the caller's loop reposts the receive, so
						// posting here too would start a second receive.
						if (callBeginReceiving)
						{	// Only go async when recursing from a different call stack!
							BeginReceiving();
						}
						return true;
					}
				}
				else
				{
					_owner.Close();
				}
				return false;
			}

			/// <summary>
			/// Starts the asynchronous receiving process.
			/// </summary>
			/// <param name="e">The argument provided for the operation.</param>
			private void BeginReceiving(EnhancedSocketAsyncEventArgs e)
			{
				try
				{
					// A false result means the receive finished at once; it is handled in the loop
					// so repeated sync completions do not recurse deeper.
					while (_owner.IsActive && ! _owner.Socket.ReceiveAsync(e))
					{
						// If returns true, the I/O operation is pending; otherwise, it is synchronous
						// If synchronous, call ReceiveAsync again (ourselves)
						if (! ReceiveAsyncCompleted(e, false))
						{
							break;
						}
					}
				}
				catch
				{
					_owner.Close();
				}
			}

			void EnhancedSocketAsyncEventArgs.ICompletedListener.Close(EnhancedSocketAsyncEventArgs e)
			{
				// An exception closes this session - it ends here.
				_owner.Close();
			}

			public override void Dispose()
			{
				if (_asyncEvent != null)
				{
					// The listener is cleared first, so a late completion no longer calls back
					// into this owner.
					_asyncEvent.Listener = null;
					if (_isOwnerOfReceiveAsyncArgs)
					{
						try
						{
							_owner.DisconnectSocket();
						}
						finally
						{
							_asyncEvent.Dispose();
						}
					}
					else
					{
						// It will be taken back when the Operation ends
						_asyncEvent.ReturnToPool();
					}
				}
			}

		}


		/// <summary>
		/// This class provides socket receipt implementation using BeginReceive.
		/// </summary>
		private class StandardRelayImpl : Implementation
		{
			private SocketRelayPoint _owner;
			private byte[] _buffer;

			public StandardRelayImpl(SocketRelayPoint owner)
			{
				_owner = owner;
			}

			public override void BeginReceiving()
			{
				// A new buffer is made on each BeginReceiving call and reused for every read after
				// it.
				_buffer = new byte[BufferSize];
				_owner.Socket.BeginReceive(_buffer, 0, BufferSize, SocketFlags.None, new AsyncCallback(BeginReceiveCallback), null);
			}

			private void BeginReceiveCallback(IAsyncResult result)
			{
				try
				{
					int bytesRead = _owner.Socket.EndReceive(result);
					_owner.InternalDataReceived(_buffer, 0, bytesRead);
					// Reposts only on real data and while active; zero bytes has already closed
					// the owner.
					if (bytesRead > 0 && _owner.IsActive)
					{
						_owner.Socket.BeginReceive(_buffer, 0, BufferSize, SocketFlags.None, new AsyncCallback(BeginReceiveCallback), null);
					}
				}
				catch
				{
					_owner.Close();
				}
			}

			public override void Dispose()
			{
				_owner.DisconnectSocket();
			}

		}

		#endregion

		#region Data members

		/// <summary>
		/// Each read returns at most 16 KB.
		/// </summary>
		private const int BufferSize = 16384;
		private Socket _socket;
		private Implementation _impl;

		#endregion
	}
}
