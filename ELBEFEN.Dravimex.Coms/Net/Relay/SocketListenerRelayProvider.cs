using System;
using System.Net;
using System.Net.Sockets;
using System.Collections.Generic;

namespace ELBEFEN.Dravimex.Coms.Net.Relay
{
	/// <summary>
	/// Base class for a relay point provider that uses sockets.
	/// </summary>
	/// <remarks>
	/// <para>A socket relay provider is a listener capable of creating relay hubs given 
	/// an external relay point provider that has a connection to a remote server. The 
	/// remote relay provider must not be a socket relay provider because this class will 
	/// automatically generate RelayHub instances as incoming connections are accepted.</para>
	/// <para>If no remote relay provider is given in the constructor and a server endpoint 
	/// is given, the resulting instances of this class act as a simple 
	/// listener used by the clients in order to communicate between applications 
	/// residing in the same machine (i.e. using the loopback interface).</para>
	/// </remarks>
	public class SocketListenerRelayProvider : IRelayPointProvider, IDisposable
	{
		#region Constructor

		/// <summary>
		/// Constructor that initializes the provider as a local-only listener.
		/// </summary>
		/// <param name="listenEndPoint">The TCP endpoint that this relay provider listens at.</param>
		/// <remarks>This constructor is typically used by client applications.</remarks>
		public SocketListenerRelayProvider(IPEndPoint listenEndPoint) : this(listenEndPoint, null)
		{}

		/// <summary>
		/// Constructor that initializes the provider as a listener that relays connections
		/// to a remote endpoint.
		/// </summary>
		/// <param name="listenEndPoint">The TCP endpoint that this relay provider listens at.</param>
		/// <param name="remoteRelayProvider">The provider to be used to communicate with the remote server.</param>
		public SocketListenerRelayProvider(IPEndPoint listenEndPoint, IRelayPointProvider remoteRelayProvider) 
		{
			// A null remote provider makes this a one-shot local listener served through
			// BeginOpenRelayPoint/OpenRelayPoint; otherwise it accepts continuously and builds a
			// RelayHub per socket.
			_remoteRelayProvider = remoteRelayProvider;
			_listener = new TcpListener(listenEndPoint);
			// Exclusive use stops another process from binding the same endpoint alongside this
			// listener.
			_listener.ExclusiveAddressUse = true;

			if (_remoteRelayProvider == null)
			{
				// Local mode only starts listening; no accept is posted here because the caller
				// posts it through BeginOpenRelayPoint.
				_listener.Start(100);
			}
			else
			{
				_listener.Start(100);
				// The hub list must exist before the first accept is posted, since the callback
				// locks and adds to it.
				_hubsCreated = new List<RelayHub>();
				// Starts the accept loop; each AcceptSocketCallback posts the next accept in its
				// finally block.
				_listener.BeginAcceptSocket(new AsyncCallback(AcceptSocketCallback), null);
			}
		}

		#endregion

		#region Properties

		/// <summary>
		/// Gets the local endpoint.
		/// </summary>
		public IPEndPoint LocalEndpoint
		{
			get { return _listener.LocalEndpoint as IPEndPoint; }
		}

		#endregion

		#region Internal methods

		/// <summary>
		/// Asynchronous accept callback.
		/// </summary>
		/// <param name="result">Result of the asynchronous operation</param>
		private void AcceptSocketCallback(IAsyncResult result)
		{
			// Kept outside the try so the catch can unregister and close a hub that was built
			// before the failure.
			RelayHub hub = null;

			try
			{
				Socket socket = _listener.EndAcceptSocket(result);
				// Create RelayHub
				hub = new RelayHub(new SocketRelayPoint(socket), _remoteRelayProvider);
				// The list is shared with hub_Closed, which can run on another thread when a hub
				// closes.
				lock (_hubsCreated)
				{
					// Subscribing under the same lock as the Add keeps hub_Closed from running its
					// Remove before the hub is in the list.
					hub.Closed += new EventHandler(hub_Closed);
					_hubsCreated.Add(hub);
				}
				// then begin it
				hub.BeginStart();
				// and notify of the creation
				OnRelayHubStarted(new RelayHubEventArgs(hub));
			}
			catch
			{
				// A null hub means the failure came from EndAcceptSocket or the RelayHub
				// constructor, so there is nothing to undo.
				if (hub != null)
				{
					// Unsubscribes and drops the hub from the list first, so the Close below
					// cannot leave a stale entry.
					hub_Closed(hub, null);
					hub.Close();
				}
			}
			finally
			{
				// fetch another connection
				if (! Disposed)
				{
					// Re-arms the accept even after a failed connection, so one bad client does
					// not stop the listener. Once Close has run, no new accept is posted.
					_listener.BeginAcceptSocket(new AsyncCallback(AcceptSocketCallback), null);
				}
			}
		}

		/// <summary>
		/// Notifies that a hub has been closed (because of an error or by the app).
		/// </summary>
		/// <param name="sender">Source of the event.</param>
		/// <param name="e">Event arguments.</param>
		private void hub_Closed(object sender, EventArgs e)
		{
			// The catch in AcceptSocketCallback passes null event args, so this handler reads only
			// the sender.
			RelayHub hub = (RelayHub) sender;
			hub.Closed -= new EventHandler(hub_Closed);

			lock (_hubsCreated)
			{
				_hubsCreated.Remove(hub);
			}
		}

		#endregion

		#region Event management

		/// <summary>
		/// Delegate used for RelayHub creation callbacks.
		/// </summary>
		public delegate void RelayHubEventHandler(object sender, RelayHubEventArgs e);

		/// <summary>
		/// Argument that holds a RelayHub.
		/// </summary>
		public class RelayHubEventArgs
		{
			/// <summary>
			/// The relay hub created as a result of an accepted server connection.
			/// </summary>
			public readonly RelayHub RelayHub;

			/// <summary>
			/// Constructor that initializes the event arguments for a given relay hub.
			/// </summary>
			/// <param name="relayHub">The newly-cerated relay hub.</param>
			public RelayHubEventArgs(RelayHub relayHub)
			{
				this.RelayHub = relayHub;
			}
		}

		/// <summary>
		/// Event that is raised when a new RelayHub has been created over an accepted server-connection.
		/// </summary>
		public event RelayHubEventHandler RelayHubStarted;

		/// <summary>
		/// Event invoker for RelayHubStarted.
		/// </summary>
		/// <param name="e">Event arguments.</param>
		protected virtual void OnRelayHubStarted(RelayHubEventArgs e)
		{
			// Handlers run on the accept callback thread, before the next accept is posted.
			if (RelayHubStarted != null) 
			{
				RelayHubStarted(this, e);
			}
		}

		#endregion

		#region Asynchronous operations

		/// <summary>
		/// Begins accepting a single connection; not supported when relaying to a remote provider (use RelayHubStarted event instead).
		/// </summary>
		public IAsyncResult BeginOpenRelayPoint(AsyncCallback callback, object state)
		{
			// In relay mode the accept loop already owns every incoming socket, so a caller-side
			// accept would compete with it.
			if (_remoteRelayProvider != null)
			{	// The server cannot create RelayPoints because it is creating RelayHubs!!
				throw new InvalidOperationException("The listener creates its relay hubs internally.");
			}
			return _listener.BeginAcceptSocket(callback, state);
		}

		/// <summary>
		/// Ends accepting a single connection; not supported when relaying to a remote provider (use RelayHubStarted event instead).
		/// </summary>
		public RelayPoint EndOpenRelayPoint(IAsyncResult asyncResult)
		{
			if (_remoteRelayProvider != null)
			{	// The server cannot create RelayPoints because it is creating RelayHubs!!
				throw new InvalidOperationException("The listener creates its relay hubs internally.");
			}
			try
			{
				// In local mode the provider hands out exactly one connection.
				return new SocketRelayPoint(_listener.EndAcceptSocket(asyncResult));
			}
			finally
			{	// Stop accepting more connections (this listener is one-socket only)
				// Runs even when EndAcceptSocket throws, so the listener is stopped after the
				// first attempt either way.
				Close();
			}
		}

		/// <summary>
		/// Opens a relay point or connection to address it.
		/// </summary>
		/// <returns>RelayPoint instance open for accessing the transmission layer.</returns>
		public RelayPoint OpenRelayPoint()
		{
			// Blocks until a client connects, then stops the listener through EndOpenRelayPoint.
			return EndOpenRelayPoint(BeginOpenRelayPoint(null, null));
		}

		#endregion

		#region Disposal

		/// <summary>
		/// Closes the listener.
		/// </summary>
		public void Close()
		{
			// ToggleValue lets only the first caller stop the listener, so repeated Close or
			// Dispose calls do nothing more.
			if (_disposed.ToggleValue(true))
			{
				try
				{
					// Errors from stopping are ignored so Close can be called from cleanup paths.
					_listener.Stop();
				}
				catch
				{}
			}
		}

		#region IDisposable Members

		void IDisposable.Dispose()
		{
			Close();
		}

		#endregion

		/// <summary>
		/// Indicates if the current object have been disposed already.
		/// </summary>
		protected bool Disposed
		{
			get { return _disposed.Value; }
		}

		#endregion

		#region Data members

		private TcpListener _listener;
		private IRelayPointProvider _remoteRelayProvider;
		private List<RelayHub> _hubsCreated;
		private TSBool _disposed;

		#endregion
	}
}
