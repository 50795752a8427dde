/*
 * Abstract base for a Radix connection that runs the shared connect, disconnect, health-check and
 * service-lookup logic, while subclasses supply the transport through OnConnect,
 * PerformDisconnect, CancelConnection, PerformPing and ProcessProxyInvoke. A connect attempt is a
 * ConnectionContext stored in _connectionContext. The first caller runs DoConnect, and every other
 * caller blocks on that context and then sees the same result. After a successful connect, an
 * interval timer pings the peer and disconnects when the ping fails. Per-thread stacks record
 * which connection serves the current local or remote call.
 */
using System;
using System.IO;
using System.Runtime.Remoting;
using System.Runtime.Remoting.Messaging;
using System.Runtime.Remoting.Proxies;
using System.Collections.Generic;

using System.Threading;
using System.Management;
using System.Security.Principal;
using System.Text;
using System.ComponentModel;

using ELBEFEN.Dravimex.Coms;
using ELBEFEN.Dravimex.Coms.Transmission;
using ELBEFEN.Dravimex.Coms.Net;
using ELBEFEN.Dravimex.Coms.Threading;
using ELBEFEN.Dravimex.Coms.Serialization;
using ELBEFEN.Dravimex.Coms.ProxyServices;

namespace ELBEFEN.Dravimex.Coms
{
    /// <summary>
    /// Provides an abstract Radix connection base class.
    /// </summary>
    public abstract class RadixConnection : IDisposable, IPingablePersistentConnection
    {
        /// <summary>
        /// Defaults for three things: how long one connect attempt may run before
        /// ConnectTimeoutCallback cancels it, the gap between health pings, and the wait those
        /// pings use. The last one is the wait of Ping() with no argument. The check ping may wait
        /// 2.5 minutes, longer than the 1.5 minute check interval.
        /// </summary>
        private static readonly TimeSpan DefaultConnectTimeout             = TimeSpan.FromMinutes(1.5);
        private static readonly TimeSpan DefaultCheckConnectionInterval    = TimeSpan.FromMinutes(1.5);
        private static readonly TimeSpan DefaultCheckConnectionPingTimeout  = TimeSpan.FromMinutes(2.5);
        internal static readonly TimeSpan DefaultPingTimeout               = TimeSpan.FromMinutes(5);

        /// <summary>
        /// Source of per-instance IDs. It is incremented atomically, so connections built on
        /// different threads never share an ID; the first connection gets 1.
        /// </summary>
        private static int _globalId = 0;
        /// <summary>
        /// _defaultConnection stays null until it is set. DefaultConnection then falls back to
        /// whatever _localConnection currently holds, so the fallback follows later changes to
        /// LocalConnection.
        /// </summary>
        private static RadixConnection _defaultConnection = null;
        private static LocalRadixConnection _localConnection =
            new LocalRadixConnection();

        /// <summary>
        /// ThreadStatic means each thread has its own chain of ConnectionContextInfo nodes. Nested
        /// calls on one thread stack up and never see another thread's context. Only the Set and
        /// Clear methods below change these fields.
        /// </summary>
        [ThreadStatic]
        private static ConnectionContextInfo _currentLocalContext;
        [ThreadStatic]
        private static ConnectionContextInfo _currentRemoteContext;

        /// <summary>
        /// _connectLock serialises two things in Connect: creating a client connect context and
        /// claiming a host context. _claimedHostContext remembers which host context has already
        /// been started, so a second caller with the same context waits instead of connecting
        /// again.
        /// </summary>
        private object _connectLock = new object();
        private ConnectionContext _claimedHostContext;
        /// <summary>
        /// Per-connection check settings, seeded from the static defaults and changed through
        /// CheckConnectionInterval and CheckConnectionPingTimeout.
        /// </summary>
        private TSTimeSpan _checkConnectionInterval = new TSTimeSpan(
            DefaultCheckConnectionInterval);
        private TSTimeSpan _checkConnectionPingTimeout = new TSTimeSpan(
            DefaultCheckConnectionPingTimeout);

        public delegate void ConnectedHandler(object sender,
            ConnectedEventArgs e);
        /// <summary>
        /// Backing delegates for the three events. The custom accessors below update them without a
        /// lock, and the On... methods copy them to a local before invoking.
        /// </summary>
        private ConnectedHandler ConnectedCallbacks;
        private EventHandler DisconnectedCallbacks;
        private CancelEventHandler ReconnectingCallbacks;

        private int _id;
        private bool _isClientConnection;
        private bool _autoReconnect;

        /// <summary>
        /// _hostConnectionState is handed to the host-side ConnectionContext. _connectionContext is
        /// non-null while a connect is pending, and for a host also from construction until its
        /// first connect finishes.
        /// </summary>
        private object _hostConnectionState;
        private ConnectionContext _connectionContext;
        private RadixConnection _parentConnection;
        private string _applicationName;

        /// <summary>
        /// _connectionCount is incremented for every new client connect context.
        /// CheckConnectionCallback captures it before pinging, so a failed ping can only tear down
        /// the connection it was checking, not a newer one made in the meantime.
        /// </summary>
        private TSBool _autoCheckConnection;
        private IntervalTimer _checkConnectionTimer;
        private TSInt _connectionCount;

        private IRadixConnectionOwner _owner = null;
        /// <summary>
        /// Null means no explicit choice; RemoteCallRegistrySelection then defers to the owner or
        /// to the virtual default.
        /// </summary>
        private ServiceRegistrySelectionModes? _remoteCallRegistrySelection = null;
        private ServiceRegistry _serviceRegistry = null;

        #region public static properties
        private static int GetNextID()
        {
            return Interlocked.Increment(ref _globalId);
        }

        /// <summary>
        /// Returns the explicitly set default connection, or the current local connection when none
        /// is set. Assigning null restores that fallback.
        /// </summary>
        public static RadixConnection DefaultConnection
        {
            get
            {
                RadixConnection result = _defaultConnection;
                if (result == null)
                {
                    result = _localConnection;
                }
                return result;
            }
            set
            {
                Interlocked.Exchange<RadixConnection>(
                    ref _defaultConnection, value);
            }
        }

        /// <summary>
        /// Unlike DefaultConnection, this is never null because the setter rejects null. IsLocal
        /// and the DefaultConnection fallback therefore always have an instance to compare with or
        /// return.
        /// </summary>
        public static LocalRadixConnection LocalConnection
        {
            get
            {
                return _localConnection;
            }
            set
            {
                if (value == null)
                {
                    throw new ArgumentNullException("LocalConnection");
                }
                Interlocked.Exchange<LocalRadixConnection>(
                    ref _localConnection, value);
            }
        }
        #endregion

        #region Local connection context properties and methods
        /// <summary>
        /// Immutable node of a per-thread stack. Each Set call pushes a node linked to the prior
        /// top, and each Clear call pops back to PriorContext.
        /// </summary>
        public class ConnectionContextInfo
        {
            public readonly RadixConnection Connection;
            public readonly ChannelStream ChannelStream;
            public readonly ConnectionContextInfo PriorContext;

            internal ConnectionContextInfo(RadixConnection connection,
                ChannelStream channelStream,
                ConnectionContextInfo priorContext)
            {
                Connection = connection;
                ChannelStream = channelStream;
                PriorContext = priorContext;
            }
        }

        public static ConnectionContextInfo CurrentLocalContext
        {
            get
            {
                return _currentLocalContext;
            }
        }

        /// <summary>
        /// Null when the current thread is not inside any local call context.
        /// </summary>
        public static RadixConnection CurrentLocalConnection
        {
            get
            {
                ConnectionContextInfo context = _currentLocalContext;
                if (context != null)
                {
                    return context.Connection;
                }
                return null;
            }
        }

        public static ChannelStream CurrentLocalChannelStream
        {
            get
            {
                ConnectionContextInfo context = _currentLocalContext;
                if (context != null)
                {
                    return context.ChannelStream;
                }
                return null;
            }
        }

        internal static void SetCurrentLocalConnection(
            RadixConnection connection)
        {
            SetCurrentLocalConnection(connection, null);
        }

        /// <summary>
        /// Pushes a new top context for this thread. Example: a call on connection A that makes a
        /// nested call on B leaves B on top with A as its PriorContext, and clearing B restores A.
        /// </summary>
        internal static void SetCurrentLocalConnection(
            RadixConnection connection,
            ChannelStream channelStream)
        {
            // Note: Only modify local context thread var in this method and
            // the one below.
            _currentLocalContext = new ConnectionContextInfo(connection,
                channelStream, _currentLocalContext);
        }

        /// <summary>
        /// Pops the top entry without comparing it to the argument. Every Set must therefore be
        /// paired with exactly one Clear in reverse order. With an empty stack this does nothing.
        /// </summary>
        internal static void ClearCurrentLocalConnection(
            RadixConnection connection)
        {
            ConnectionContextInfo context = _currentLocalContext;
            if (context != null)
            {
                _currentLocalContext = context.PriorContext;
            }
        }
        #endregion

        #region Remote connection context properties and methods
        public static ConnectionContextInfo CurrentRemoteContext
        {
            get
            {
                return _currentRemoteContext;
            }
        }

        public static RadixConnection CurrentRemoteConnection
        {
            get
            {
                ConnectionContextInfo context = _currentRemoteContext;
                if (context != null)
                {
                    return context.Connection;
                }
                return null;
            }
        }

        public static ChannelStream CurrentRemoteChannelStream
        {
            get
            {
                ConnectionContextInfo context = _currentRemoteContext;
                if (context != null)
                {
                    return context.ChannelStream;
                }
                return null;
            }
        }

        /// <summary>
        /// Remote counterpart of the local context methods. It uses a separate per-thread stack, so
        /// a thread can be inside a local and a remote call at the same time.
        /// </summary>
        internal static void SetCurrentRemoteConnection(
            RadixConnection connection)
        {
            SetCurrentRemoteConnection(connection, null);
        }

        internal static void SetCurrentRemoteConnection(
            RadixConnection connection,
            ChannelStream channelStream)
        {
            // Note: Only modify remote context thread var in this method and
            // the one below.
            _currentRemoteContext = new ConnectionContextInfo(connection,
                channelStream, _currentRemoteContext);
        }

        /// <summary>
        /// Pops the top remote entry whichever connection is passed; an empty stack is left
        /// unchanged.
        /// </summary>
        internal static void ClearCurrentRemoteConnection(
            RadixConnection connection)
        {
            ConnectionContextInfo context = _currentRemoteContext;
            if (context != null)
            {
                _currentRemoteContext = context.PriorContext;
            }
        }
        #endregion

        #region Public events
        /// <summary>
        /// Subscription uses a compare-and-swap loop instead of a lock. A combined delegate is
        /// built from a snapshot and stored only if the field still holds that snapshot; otherwise
        /// the loop retries with the value another thread stored. Disconnected and Reconnecting use
        /// the same pattern.
        /// </summary>
        public event ConnectedHandler Connected
        {
            add
            {
                ConnectedHandler initial = ConnectedCallbacks;
                ConnectedHandler comparand;
                do
                {
                    comparand = initial;
                    ConnectedHandler newValue =
                        (ConnectedHandler)Delegate.Combine(comparand, value);
                    // CompareExchange returns the value it found. The loop ends only when that
                    // equals the snapshot used to build newValue, which means no concurrent add or
                    // remove was lost.
                    initial = Interlocked.CompareExchange<ConnectedHandler>(
                        ref ConnectedCallbacks, newValue, comparand);
                } while (initial != comparand);
            }
            remove
            {
                ConnectedHandler initial = ConnectedCallbacks;
                ConnectedHandler comparand;
                do
                {
                    comparand = initial;
                    ConnectedHandler newValue =
                        (ConnectedHandler)Delegate.Remove(comparand, value);
                    initial = Interlocked.CompareExchange<ConnectedHandler>(
                        ref ConnectedCallbacks, newValue, comparand);
                } while (initial != comparand);
            }
        }

        public event EventHandler Disconnected
        {
            add
            {
                EventHandler initial = DisconnectedCallbacks;
                EventHandler comparand;
                do
                {
                    comparand = initial;
                    EventHandler newValue =
                        (EventHandler)Delegate.Combine(comparand, value);
                    initial = Interlocked.CompareExchange<EventHandler>(
                        ref DisconnectedCallbacks, newValue, comparand);
                } while (initial != comparand);
            }
            remove
            {
                EventHandler initial = DisconnectedCallbacks;
                EventHandler comparand;
                do
                {
                    comparand = initial;
                    EventHandler newValue =
                        (EventHandler)Delegate.Remove(comparand, value);
                    initial = Interlocked.CompareExchange<EventHandler>(
                        ref DisconnectedCallbacks, newValue, comparand);
                } while (initial != comparand);
            }
        }

        public event CancelEventHandler Reconnecting
        {
            add
            {
                CancelEventHandler initial = ReconnectingCallbacks;
                CancelEventHandler comparand;
                do
                {
                    comparand = initial;
                    CancelEventHandler newValue =
                        (CancelEventHandler)Delegate.Combine(comparand, value);
                    initial = Interlocked.CompareExchange<CancelEventHandler>(
                        ref ReconnectingCallbacks, newValue, comparand);
                } while (initial != comparand);
            }
            remove
            {
                CancelEventHandler initial = ReconnectingCallbacks;
                CancelEventHandler comparand;
                do
                {
                    comparand = initial;
                    CancelEventHandler newValue =
                        (CancelEventHandler)Delegate.Remove(comparand, value);
                    initial = Interlocked.CompareExchange<CancelEventHandler>(
                        ref ReconnectingCallbacks, newValue, comparand);
                } while (initial != comparand);
            }
        }
        #endregion

        #region protected constructor
        /// <summary>
        /// Constructs a radix connection.
        /// </summary>
        /// <param name="applicationName">
        /// Specifies the application name for the connection.
        /// </param>
        protected RadixConnection(string applicationName) :
            this(applicationName, true)
        {
        }

        /// <summary>
        /// Constructs a radix connection.
        /// </summary>
        /// <param name="isClientConnection">
        /// Specifies whether this connection is the client side.
        /// </param>
        protected RadixConnection(bool isClientConnection) :
            this(null, isClientConnection, null)
        {
        }

        /// <summary>
        /// Constructs a radix connection.
        /// </summary>
        /// <param name="applicationName">
        /// Specifies the application name for the connection.
        /// </param>
        /// <param name="isClientConnection">
        /// Specifies whether this connection is the client side.
        /// </param>
        protected RadixConnection(string applicationName, bool isClientConnection) :
            this(applicationName, isClientConnection, null)
        {
        }

        /// <summary>
        /// Constructs a radix connection.
        /// </summary>
        /// <param name="applicationName">
        /// Specifies the application name for the connection.
        /// </param>
        /// <param name="isClientConnection">
        /// Specifies whether this connection is the client side.
        /// </param>
        /// <param name="hostConnectionState">
        /// The connection state object for the connection.
        /// </param>
        protected RadixConnection(string applicationName, bool isClientConnection,
            object hostConnectionState) :
            this(applicationName, isClientConnection, hostConnectionState, null)
        {
        }
        
        /// <summary>
        /// Constructs a radix connection.
        /// </summary>
        /// <param name="applicationName">
        /// Specifies the application name for the connection.
        /// </param>
        /// <param name="isClientConnection">
        /// Specifies whether this connection is the client side.
        /// </param>
        /// <param name="hostConnectionState">
        /// The connection state object for the connection.
        /// </param>
        /// <param name="owner">
        /// The connection owner for this connection.  Null for no owner.
        /// </param>
        protected RadixConnection(string applicationName, bool isClientConnection,
            object hostConnectionState, IRadixConnectionOwner owner)
        {
            // Order matters here. _hostConnectionState must be set before SetIsClientConnection,
            // which builds the host ConnectionContext from it. CheckConnectionInterval is virtual,
            // so a derived override runs here before the derived constructor body.
            _id = GetNextID();
            _applicationName = applicationName;
            _owner = owner;
            _hostConnectionState = hostConnectionState;
            _serviceRegistry = new ServiceRegistry();
            SetIsClientConnection(isClientConnection);
            _checkConnectionTimer = new IntervalTimer(
                new TimerCallback(CheckConnectionCallback),
                CheckConnectionInterval);
        }
        #endregion

        #region Abstract methods
        /// <summary>
        /// Returns a value indicating whether the connection is currently
        /// connected.
        /// </summary>
        /// <value>
        /// A value indicating whether the connection is currently connected.
        /// </value>
        public abstract bool IsConnected
        {
            get;
        }

        public abstract DateTime ConnectedTime
        {
            get;
        }

        public abstract DateTime LastSendTime
        {
            get;
        }

        public abstract DateTime LastReceiveTime
        {
            get;
        }
        #endregion

        #region abstract methods for subclasses
        /// <summary>
        /// When overriden in a derived class, returns the current client
        /// information.
        /// </summary>
        /// <value>
        /// The RadixClientInfo for the remote client.  <b>null</b> if
        /// unknown or this is a local connection.
        /// </value>
        public abstract ClientInfo RemoteClientInfo
        {
            get;
        }

        /// <summary>
        /// When overriden in a derived class, pings the remote end of the
        /// connection.
        /// </summary>
        /// <param name="timeout">
        /// A TimeSpan indicating the maximum time to wait for a response.
        /// </param>
        protected abstract PingResult PerformPing(TimeSpan timeout);

        /// <summary>
        /// When overriden in a derived class, performs the connection
        /// operation.
        /// </summary>
        /// <remarks>
        /// This must block until the connection is successfully established
        /// or it fails and should return a boolean indicating success or an
        /// exception setting the <see cref="ConnectionContext.ExceptionResult" />.
        /// <p>
        /// The child class can rely on the base class handling all AutoReconnect
        /// callback logic.
        /// </p>
        /// </remarks>
        /// <param name="connectionContext">
        /// The connection context for this connect operation.
        /// </param>
        protected abstract void OnConnect(ConnectionContext connectionContext);

        /// <summary>
        /// When overriden in a derived class, disconnects the connection.
        /// </summary>
        protected abstract void PerformDisconnect();

        /// <summary>
        /// When overriden in a derived class, cancels in-process connection
        /// operations.
        /// </summary>
        /// <param name="connectionContext">
        /// The connection context for the active connection.
        /// </param>
        protected abstract void CancelConnection(
            ConnectionContext connectionContext);
        #endregion

        #region IDisposable members

        /// <summary>
        /// Disconnects and releases the check timer. No finalizer is declared in this class, so
        /// these resources are released only through this call.
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
            System.GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Disposes resources associated with the connection.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            // Disconnect runs before the timer is disposed. The timer field is then nulled, so the
            // connection must not be reused after Dispose.
            if (disposing)
            {
                Disconnect();
                if (_checkConnectionTimer != null)
                {
                    _checkConnectionTimer.Dispose();
                    _checkConnectionTimer = null;
                }
            }
        }
        #endregion

        #region public properties

        public int ID
        {
            get
            {
                return _id;
            }
        }

        public string ApplicationName
        {
            get
            {
                return _applicationName;
            }
        }

        protected void SetApplicationName(string applicationName)
        {
            _applicationName = applicationName;
        }

        /// <summary>
        /// Switching to the host side creates a fresh ConnectionContext carrying the host state,
        /// which the first Connect or CheckConnection then claims and runs. Switching to the client
        /// side leaves any existing context in place.
        /// </summary>
        internal void SetIsClientConnection(bool isClientConnection)
        {
            _isClientConnection = isClientConnection;
            if (IsHostConnection)
            {
                _connectionContext = new ConnectionContext(this,
                    _hostConnectionState);
            }
        }

        public bool IsClientConnection
        {
            get
            {
                return _isClientConnection;
            }
        }

        public bool IsHostConnection
        {
            get
            {
                return !IsClientConnection;
            }
        }

        /// <summary>
        /// The hash is the unique ID. Equals is not overridden, so equality stays reference-based
        /// and consistent with this hash.
        /// </summary>
        public override int GetHashCode()
        {
            return ID;
        }

        /// <summary>
        /// Indicates whether this RadixConnection is a local connection.
        /// </summary>
        /// <value>
        /// True if this RadixConnection is a local connection,
        /// otherwise false.
        /// </value>
        public bool IsLocal
        {
            // Reference comparison against the current static LocalConnection, so the result
            // changes if LocalConnection is reassigned.
            get
            {
                return this == LocalConnection;
            }
        }

        /// <summary>
        /// Returns the connection owner.
        /// </summary>
        /// <value>
        /// The connection owner.  Null for no owner.
        /// </value>
        public IRadixConnectionOwner Owner
        {
            get
            {
                return _owner;
            }
        }

        /// <summary>
        /// Precedence: an explicitly set value first, then the owner's setting, then
        /// DefaultRemoteCallRegistrySelection, which is AllowAny unless a subclass overrides it.
        /// </summary>
        public ServiceRegistrySelectionModes RemoteCallRegistrySelection
        {
            get
            {
                if (_remoteCallRegistrySelection.HasValue)
                {
                    return _remoteCallRegistrySelection.Value;
                }
                if (Owner != null)
                {
                    return Owner.RemoteCallRegistrySelection;
                }
                return DefaultRemoteCallRegistrySelection;
            }
            set
            {
                _remoteCallRegistrySelection = value;
            }
        }

        protected virtual ServiceRegistrySelectionModes DefaultRemoteCallRegistrySelection
        {
            get
            {
                return ServiceRegistrySelectionModes.AllowAny;
            }
        }

        public ServiceRegistry ServiceRegistry
        {
            get
            {
                return _serviceRegistry;
            }
            set
            {
                // Replaced atomically. Setting null makes FindServiceInfoForRemoteCall skip
                // straight to the owner and parent lookups.
                Interlocked.Exchange<ServiceRegistry>(ref _serviceRegistry,
                    value);
            }
        }

        /// <summary>
        /// Entry point for an incoming call. It resolves the target service and lets the service
        /// engine run it. An unknown target raises ServiceNotFoundException to the caller rather
        /// than returning null.
        /// </summary>
        internal ProxyMethodReturn ProcessMethodCallFromRemote(ServiceEngine
            serviceEngine, ProxyMethodCall methodCall, object callState)
        {
            ServiceInfo serviceInfo =
                FindServiceInfoForRemoteCall(methodCall);
            if (serviceInfo != null)
            {
                return serviceEngine.ProcessLocalServiceCall(this,
                    methodCall, serviceInfo, callState);
            }
            else
            {
                throw new ServiceNotFoundException(
                    methodCall.ServiceTargetName);
            }
        }

        /// <summary>
        /// Lookup order: this connection's own registry, always; then the owner, when the selection
        /// includes AllowOwnerRegistry; then the parent, when it includes
        /// AllowParentConnectionRegistry. The first non-null hit wins. The parent step calls the
        /// parent's own FindServiceInfoForRemoteCall, so it applies the parent's selection and may
        /// climb further up.
        /// </summary>
        public virtual ServiceInfo FindServiceInfoForRemoteCall(
            ProxyMethodCall methodCall)
        {
            ServiceInfo serviceInfo = null;

            if (_serviceRegistry != null)
            {
                serviceInfo = _serviceRegistry.GetServiceInfo(ServiceEngine,
                    methodCall.ServiceTargetName);
                if (serviceInfo != null)
                {
                    return serviceInfo;
                }
            }

            // Flag test with bitwise AND. For example, a selection holding only
            // AllowParentConnectionRegistry skips the owner and goes straight to the parent.
            if (Owner != null && (RemoteCallRegistrySelection &
                ServiceRegistrySelectionModes.AllowOwnerRegistry) ==
                ServiceRegistrySelectionModes.AllowOwnerRegistry)
            {
                serviceInfo = Owner.FindServiceInfoForRemoteCall(this,
                    methodCall);
                if (serviceInfo != null)
                {
                    return serviceInfo;
                }
            }

            if (ParentConnection != null && (RemoteCallRegistrySelection &
                ServiceRegistrySelectionModes.AllowParentConnectionRegistry) ==
                ServiceRegistrySelectionModes.AllowParentConnectionRegistry)
            {
                serviceInfo = ParentConnection.FindServiceInfoForRemoteCall(
                    methodCall);
                if (serviceInfo != null)
                {
                    return serviceInfo;
                }
            }

            return null;
        }

        /// <summary>
        /// Gate for outgoing proxy calls; CheckConnection may first start a connect or wait for
        /// one. A false result becomes a ReturnMessage carrying an exception, which the remoting
        /// proxy raises to the caller. A ConnectionFailedException thrown by the connect itself
        /// propagates from here instead.
        /// </summary>
        internal IMessage InternalProcessProxyInvoke(ServiceProxy serviceProxy,
            ProxyMethodCall methodCall, IMethodCallMessage proxyMessage)
        {
            Exception exContext = null;
            if (!CheckConnection(ref exContext))
            {
                if (exContext == null)
                {
                    return new ReturnMessage(new NotConnectedException(),
                        proxyMessage);
                }
                else
                {
                    return new ReturnMessage(exContext, proxyMessage);
                }
            }
            else
            {
                return ProcessProxyInvoke(serviceProxy, methodCall,
                    proxyMessage);
            }
        }

        protected abstract IMessage ProcessProxyInvoke(ServiceProxy
            serviceProxy, ProxyMethodCall methodCall, IMethodCallMessage proxyMessage);

        /// <summary>
        /// Hands an incoming request stream to the resolved ServiceEngine, with this connection as
        /// the receiver and no call state.
        /// </summary>
        protected void ProcessServiceEngineRemoteCall(Stream stream)
        {
            ServiceEngine.ReceiveStreamServiceCall(this, stream, null);
        }

        /// <summary>
        /// Resolution order: the owner's engine, then the parent connection's (which applies the
        /// same rule recursively), then ServiceEngine.DefaultInstance.
        /// </summary>
        protected internal virtual ServiceEngine ServiceEngine
        {
            get
            {
                IRadixConnectionOwner owner = Owner;
                if (owner != null)
                {
                    ServiceEngine serviceEngine = owner.ServiceEngine;
                    if (serviceEngine != null)
                    {
                        return serviceEngine;
                    }
                }
                RadixConnection parent = ParentConnection;
                if (parent != null)
                {
                    ServiceEngine serviceEngine = parent.ServiceEngine;
                    if (serviceEngine != null)
                    {
                        return serviceEngine;
                    }
                }
                return ServiceEngine.DefaultInstance;
            }
        }

        /// <summary>
        /// Applies local error handling filters to exceptions sent back over
        /// the network.
        /// </summary>
        /// <param name="ex">
        /// The exception to filter.
        /// </param>
        protected Exception GetException(Exception ex)
        {
            // Filtering is delegated to whichever engine the ServiceEngine property resolves for
            // this connection.
            return ServiceEngine.GetException(ex);
        }

        /// <summary>
        /// Issues a ping request over the connection and returns a flag indicating
        /// success or time out.
        /// </summary>
        /// <returns>
        /// A <b>PingResult</b> object indicating the result of the ping.
        /// </returns>
        public PingResult Ping()
        {
            return Ping(DefaultPingTimeout);
        }

        /// <summary>
        /// Issues a ping request over the connection and returns a flag indicating
        /// success or time out.
        /// </summary>
        /// <param name="timeout">
        /// Maximum time to wait.
        /// </param>
        /// <returns>
        /// A <b>PingResult</b> object indicating the result of the ping.
        /// </returns>
        public PingResult Ping(TimeSpan timeout)
        {
            // With InternalPingTimer, PerformPing runs on a separate thread started through
            // Utils.StartThread, and the caller waits at most the timeout. If that expires the
            // caller gets TimeOut, while the background ping keeps running. Otherwise PerformPing
            // runs on the caller's thread, must enforce the timeout itself, and its exceptions
            // reach the caller.
            if (InternalPingTimer)
            {
                PingState pingState = new PingState(timeout);
                Utils.StartThread(new WaitCallback(BackgroundPing),
                    pingState, ThreadPriority.AboveNormal,
                    RadixWaitCallbackFlags.NoWorkerPool);
                if (!pingState.WaitForFinish())
                {
                    return PingResult.TimeOut;
                }
                return pingState.Result;
            }
            else
            {
                return PerformPing(timeout);
            }
        }

        /// <summary>
        /// Subclasses return false when PerformPing already honours its timeout and can run on the
        /// caller's thread.
        /// </summary>
        protected virtual bool InternalPingTimer
        {
            get
            {
                return true;
            }
        }

        /// <summary>
        /// Any exception from PerformPing becomes UnknownError. The finally always signals, so a
        /// waiting caller is released even on failure.
        /// </summary>
        private void BackgroundPing(object threadState)
        {
            PingState pingState;

            pingState = (PingState)threadState;
            try
            {
                try
                {
                    pingState.Result = PerformPing(pingState.Timeout);
                }
                catch
                {
                    pingState.Result = PingResult.UnknownError;
                }
            }
            finally
            {
                pingState.SignalFinished();
            }
        }

        /// <summary>
        /// Hand-off object between Ping and BackgroundPing. The background thread writes Result
        /// before setting the event, and the caller reads Result only after WaitForFinish returns
        /// true.
        /// </summary>
        private class PingState
        {
            private ManualResetEvent WaitHandle;
            public TimeSpan Timeout;
            public PingResult Result;

            public PingState(TimeSpan timeout)
            {
                WaitHandle = new ManualResetEvent(false);
                Timeout = timeout;
            }

            public bool WaitForFinish()
            {
                // Zero or negative timeouts are treated as no limit by passing -1, an infinite
                // wait, to WaitOne.
                if (Timeout.Ticks > 0)
                {
                    return WaitHandle.WaitOne(Timeout, false);
                }
                else
                {
                    return WaitHandle.WaitOne(-1, false);
                }
            }

            public void SignalFinished()
            {
                WaitHandle.Set();
            }
        }

        [Serializable()]
        private class SessionConnection : IDisposable
        {
            public SessionConnection()
            {
            }

            ~SessionConnection()
            {
                Dispose(false);
            }

            public void Dispose()
            {
                Dispose(true);
                System.GC.SuppressFinalize(this);
            }

            protected void Dispose(bool disposing)
            {
            }
        }

        /// <summary>
        /// One connect attempt shared by every thread that asks for it. The thread running
        /// DoConnect stores any failure in ExceptionResult and calls SetFinished, and waiting
        /// threads then read that same result. The manual-reset event stays signalled, so later
        /// waits return at once.
        /// </summary>
        public class ConnectionContext
        {
            public readonly RadixConnection Connection;
            private List<int> _reconnectThreadIds;
            public readonly ManualResetEvent ReconnectionFinishedWaitHandle;
            private TSBool _isFinished;
            private object _connectionState;
            public readonly bool IsAutoReconnect;

            /// <summary>
            /// Set by DoConnect on failure or cancellation, or by OnConnect. Connect reads it only
            /// after WaitForFinish and wraps a non-null value in ConnectionFailedException.
            /// </summary>
            public Exception ExceptionResult;

            internal ConnectionContext(RadixConnection connection)
                : this(connection, false)
            {
            }

            internal ConnectionContext(RadixConnection connection,
                bool isAutoReconnect) :
                this(connection, isAutoReconnect, null)
            {
            }

            internal ConnectionContext(RadixConnection connection,
                object connectionState)
                : this(connection, false, connectionState)
            {
            }

            /// <summary>
            /// The constructing thread is registered as a reconnect thread, so CheckConnection on
            /// that thread does not wait on this context. For a client, that is the thread that
            /// then runs DoConnect; a host context is built in the connection's constructor.
            /// </summary>
            internal ConnectionContext(RadixConnection connection,
                bool isAutoReconnect, object connectionState)
            {
                Connection = connection;
                _reconnectThreadIds = new List<int>();
                AddReconnectThread();

                ReconnectionFinishedWaitHandle = new ManualResetEvent(false);
                IsAutoReconnect = isAutoReconnect;
                _connectionState = connectionState;
                _isFinished.Value = false;
            }

            /// <summary>
            /// The flag is set before the event, so WaitForFinish can skip waiting once finished;
            /// the event releases anyone already blocked.
            /// </summary>
            internal void SetFinished()
            {
                _isFinished.Value = true;
                ReconnectionFinishedWaitHandle.Set();
            }

            /// <summary>
            /// Blocks with no timeout. The attempt itself is bounded by the TimeoutTimer in
            /// DoConnect, which calls CancelConnection when it fires.
            /// </summary>
            public void WaitForFinish()
            {
                if (!_isFinished)
                {
                    ReconnectionFinishedWaitHandle.WaitOne();
                }
            }

            public object ConnectionState
            {
                get
                {
                    return _connectionState;
                }
                set
                {
                    _connectionState = value;
                }
            }

            /// <summary>
            /// Returns a flag indicating whether the current thread is the
            /// session reconnect thread.
            /// </summary>
            /// <remarks>
            /// For RadixSessionConnection, the ReconnectNotifyCallback can call
            /// CurrentConnection.Disconnect() to force a reconnection attempt.
            /// In this scenario, the reconnect thread needs to be able to tell
            /// if it caller Disconnect() in order to not report an error...
            /// because Disconnect() is a "normal" call an is
            /// not considered an error.
            /// </remarks>
            public bool IsReconnectThread()
            {
                // Used by CheckConnection. Without this test, a thread that makes a proxy call
                // during OnConnect would wait on its own unfinished context forever.
                return _reconnectThreadIds.Contains(
                    Thread.CurrentThread.ManagedThreadId);
            }

            /// <summary>
            /// Adds the calling thread's managed ID. A thread added twice must be removed twice,
            /// because List.Remove drops only one occurrence.
            /// </summary>
            public void AddReconnectThread()
            {
                _reconnectThreadIds.Add(Thread.CurrentThread.ManagedThreadId);
            }

            public void RemoveReconnectThread()
            {
                _reconnectThreadIds.Remove(Thread.CurrentThread.ManagedThreadId);
            }
        }
        #endregion

        #region Radix client information
        /// <summary>
        /// Defines basic client information.
        /// </summary>
        public class ClientInfo : ISerializableEx
        {
            /// <summary>
            /// Snapshot of the client machine and user that travels with the connection; the
            /// version number is written first in the serialized form.
            /// </summary>
            internal const int CurrentVersion = 1;

            private static string _localOsSerialNum;

            private int _version;
            private string _windowsUserName;
            private string _windowsDomainName;
            private string _machineName;
            private string _osVersion;
            private string _clrVersion;
            private string _osSerialNum;

            /// <summary>
            /// This will only be called once!
            /// </summary>
            static ClientInfo()
            {
                // Runs once per AppDomain. It queries WMI's Win32_OperatingSystem and keeps the
                // first SerialNumber found. Any exception yields "UNKNOWN", but a successful query
                // with no serial leaves the cache null, and every instance then carries that null.
                try
                {
                    ManagementObjectSearcher searcher =
                        new ManagementObjectSearcher("Select * From Win32_OperatingSystem");
                    ManagementObjectCollection coll = searcher.Get();
                    foreach (ManagementObject obj in coll)
                    {
                        object osSerialNum = obj["SerialNumber"];
                        if (osSerialNum != null)
                        {
                            _localOsSerialNum = osSerialNum.ToString();
                            break;
                        }
                    }
                }
                catch
                {
                    _localOsSerialNum = "UNKNOWN";
                }
            }

            /// <summary>
            /// Captures the current process's user, domain, machine, OS and CLR version strings,
            /// plus the serial number cached by the static constructor.
            /// </summary>
            internal ClientInfo()
            {
                _version = CurrentVersion;
                _windowsUserName = Environment.UserName;
                _windowsDomainName = Environment.UserDomainName;
                _machineName = Environment.MachineName;
                _osVersion = Environment.OSVersion.ToString();
                _clrVersion = Environment.Version.ToString();
                _osSerialNum = _localOsSerialNum;
            }

            void ISerializableEx.Serialize(SerializationWriter writer,
                object state)
            {
                // Write order defines the wire format. Deserialize must read the same fields in
                // the same order, and any new field must be added at the same position on both
                // sides.
                writer.WritePositiveInteger(_version);
                writer.WriteString(_windowsUserName);
                writer.WriteString(_windowsDomainName);
                writer.WriteString(_machineName);
                writer.WriteString(_osVersion);
                writer.WriteString(_clrVersion);
                writer.WriteString(_osSerialNum);
            }

            void ISerializableEx.Deserialize(SerializationReader reader,
                object state)
            {
                // Reads fields in the order Serialize wrote them. The version is read first but
                // does not change which fields follow.
                _version = reader.ReadPositiveInteger();
                _windowsUserName = reader.ReadString();
                _windowsDomainName = reader.ReadString();
                _machineName = reader.ReadString();
                _osVersion =  reader.ReadString();
                _clrVersion = reader.ReadString();
                _osSerialNum = reader.ReadString();
            }

            public string WindowsUserName
            {
                get
                {
                    return _windowsUserName;
                }
            }
            public string WindowsDomainName
            {
                get
                {
                    return _windowsDomainName;
                }
            }
            public string MachineName
            {
                get
                {
                    return _machineName;
                }
            }
            public string OSVersion
            {
                get
                {
                    return _osVersion;
                }
            }
            public string ClrVersion
            {
                get
                {
                    return _clrVersion;
                }
            }
            public string OSSerialNumber
            {
                get
                {
                    return _osSerialNum;
                }
            }
        }
        #endregion

        /// <summary>
        /// Thrown when the connection has failed.
        /// </summary>
        /// <remarks>
        /// This exception includes a built-in simple serialization error
        /// handler.  If a possible exception can be thrown during connection
        /// attempts, this exception can/should be used as a base exception
        /// to be thrown for connection errors.  On the client end of a connection
        /// the <see cref="Exception.GetBaseException" /> method can be used to
        /// unwrap the remote exception -- since remote exceptions may not be
        /// serializable.
        /// <p>
        /// The details of this exception are immediately available.  However,
        /// the base exception is delayed until <see cref="Exception.GetBaseException" />
        /// is invoked.  This is done because it provides the simplest way to
        /// represent serializable and non-serializable remote exceptions.
        /// </p>
        /// </remarks>
        [Serializable()]
        public class ConnectionFailedException :
            Exception, ISerializableEx
        {
            /// <summary>
            /// The inner exception is kept in this private field and never passed to the base
            /// constructor, so InnerException stays null. Message and GetBaseException are the only
            /// ways to reach it.
            /// </summary>
            private Exception _innerException;

            public ConnectionFailedException()
            {
            }

            public ConnectionFailedException(Exception innerException)
            {
                _innerException = innerException;
            }

            /// <summary>
            /// Writes a tag byte, then a payload. Tag 0 means no inner exception, tag 1 an inner
            /// ISerializableEx written whole, and tag 2 any other exception, of which only the
            /// message is sent. Example: an IOException goes out as tag 2 with its message and
            /// comes back as an ApplicationException with that message, losing its type and stack
            /// trace.
            /// </summary>
            protected virtual void OnSerialize(SerializationWriter writer,
                object state)
            {
                if (_innerException == null)
                {
                    writer.WriteByte(0);
                    return;
                }
                if (_innerException is ISerializableEx)
                {
                    writer.WriteByte(1);
                    writer.WriteSerializableAbstractObject(
                        (ISerializableEx)_innerException);
                    return;
                }
                else
                {
                    writer.WriteByte(2);
                    writer.WriteString(_innerException.Message);
                }
            }

            protected virtual void OnDeserialize(SerializationReader reader,
                object state)
            {
                // Tag 0, or any tag not listed, leaves the inner exception null.
                switch (reader.ReadByte())
                {
                    case 1:
                        _innerException = reader.ReadSerializableAbstractObject<
                            Exception>();
                        break;
                    case 2:
                        _innerException = new ApplicationException(
                            reader.ReadString());
                        break;
                }
            }

            /// <summary>
            /// Built on each read. With an inner message "Host unreachable" it yields "The
            /// connection attempt failed: Host unreachable"; with no inner exception it yields "The
            /// connection attempt failed.".
            /// </summary>
            public override string Message
            {
                get
                {
                    StringBuilder msg = new StringBuilder();
                    msg.Append("The connection attempt failed");
                    if (_innerException != null)
                    {
                        msg.Append(": ");
                        msg.Append(_innerException.Message);
                    }
                    else
                    {
                        msg.Append(".");
                    }
                    return msg.ToString();
                }
            }

            /// <summary>
            /// Returns the stored inner exception itself rather than that exception's own base
            /// exception, so only one level is unwrapped.
            /// </summary>
            public override Exception GetBaseException()
            {
                if (_innerException != null)
                {
                    return _innerException;
                }
                return base.GetBaseException();
            }

            void ISerializableEx.Serialize(SerializationWriter writer,
                object state)
            {
                OnSerialize(writer, state);
            }

            void ISerializableEx.Deserialize(SerializationReader reader,
                object state)
            {
                OnDeserialize(reader, state);
            }
        }

        public class ConnectedEventArgs : EventArgs
        {
            /// <summary>
            /// Passed to Connected handlers so they can reach the context of the attempt, including
            /// its ConnectionState.
            /// </summary>
            public readonly ConnectionContext ConnectionContext;

            internal ConnectedEventArgs(ConnectionContext connectionContext)
            {
                this.ConnectionContext = connectionContext;
            }
        }

        #region Methods for subclasses

        #region AutoDisconnect
        /// <summary>
        /// If set to true, the connection will be AutoReconnect in case of a
        /// network failure.
        /// </summary>
        /// <value>
        /// A boolean indicating whether the connection will attempt to
        /// re-established a connection after a network failure.
        /// </value>
        public virtual bool AutoReconnect
        {
            // Consulted only by CheckConnection, and only for client connections. When true, a
            // proxy call on a disconnected connection starts a new connect flagged as
            // auto-reconnect, which first raises Reconnecting.
            get
            {
                return _autoReconnect;
            }
            set
            {
                _autoReconnect = value;
            }
        }

        [ Obsolete() ]
        public virtual bool AutoDisconnect
        {
            // Always reads false. Setting true throws NotSupportedException, while setting false
            // is accepted and does nothing.
            get
            {
                return false;
            }
            set
            {
                if (value)
                {
                    throw new NotSupportedException();
                }
            }
        }

        public virtual TimeSpan AutoDisconnectTimeout
        {
            // Reports TimeSpan.MinValue and ignores assignment unless a subclass overrides it.
            get
            {
                return TimeSpan.MinValue;
            }
            set
            {
            }
        }

        protected virtual bool DelayAutoDisconnect()
        {
            return false;
        }
        #endregion

        #region ParentConnection and internal connection methods
        /// <summary>
        /// Gets the parent connection.  Null if there is no paret connection.
        /// </summary>
        public RadixConnection ParentConnection
        {
            get
            {
                return _parentConnection;
            }
        }

        internal void SetParentConnection(RadixConnection connection)
        {
            // Unhooks the Disconnected handler from the old parent before replacing it. The
            // handler on the new parent is attached later by DoConnect, not here.
            RemoveParentConnectionCallbacks();
            _parentConnection = connection;
        }

        private void AddParentConnectionCallbacks()
        {
            // Subscribes so that a parent disconnect also disconnects this connection. Called from
            // DoConnect and removed again if that connect fails.
            if (_parentConnection != null)
            {
                _parentConnection.Disconnected +=
                    new EventHandler(_parentConnection_Disconnected);
            }
        }

        private void RemoveParentConnectionCallbacks()
        {
            RemoveParentConnectionCallbacks(_parentConnection);
        }

        private void RemoveParentConnectionCallbacks(
            RadixConnection parentConnection)
        {
            // Removing with a new delegate instance works because delegates compare equal when
            // their target and method match.
            if (parentConnection != null)
            {
                parentConnection.Disconnected -=
                    new EventHandler(_parentConnection_Disconnected);
            }
        }

        /// <summary>
        /// If the parent connection is disconnected, this connection will
        /// automatially be disconnected.
        /// </summary>
        /// <param name="sender">
        /// The event sender.
        /// </param>
        /// <param name="e">
        /// The event interface.
        /// </param>
        private void _parentConnection_Disconnected(object sender, EventArgs e)
        {
            // Unhooks from the sender rather than from _parentConnection, which may have been
            // replaced since the subscription, then disconnects this connection.
            RemoveParentConnectionCallbacks(sender as RadixConnection);
            Disconnect();
        }
        #endregion

        #region Auto check connection
        /// <summary>
        /// Turns auto check connection ON and OFF.  The interval is specified
        /// by the CheckConnectionInterval property.
        /// Setting this to <b>true</b> will cause the check connection thread
        /// to start and
        /// setting it to <b>false</b> will stop the check connection thread.
        /// </summary>
        public virtual bool AutoCheckConnection
        {
            get
            {
                return _autoCheckConnection;
            }
            set
            {
                // Acts only when ToggleValue reports a change. Enabling starts the timer only if
                // already connected; otherwise DoConnect starts it after the next successful
                // connect. Disabling stops the timer at once.
                if (_autoCheckConnection.ToggleValue(value))
                {
                    if (value == true)
                    {
                        if (IsConnected)
                        {
                            _checkConnectionTimer.Active = true;
                        }
                    }
                    else
                    {
                        _checkConnectionTimer.Active = false;
                    }
                }
            }
        }

        /// <summary>
        /// Gets the check connection interval.
        /// </summary>
        public virtual TimeSpan CheckConnectionInterval
        {
            get
            {
                return _checkConnectionInterval;
            }
            set
            {
                // Stores the value and pushes it to the running timer, so the new interval applies
                // without reconnecting.
                _checkConnectionInterval.Value = value;
                _checkConnectionTimer.Interval = CheckConnectionInterval;
            }
        }

        /// <summary>
        /// Gets/Sets the check connection ping timeout.
        /// </summary>
        public virtual TimeSpan CheckConnectionPingTimeout
        {
            get
            {
                return _checkConnectionPingTimeout;
            }
            set
            {
                // Read on every check, so a change applies from the next timer tick.
                _checkConnectionPingTimeout.Value = value;
            }
        }

        #endregion

        #region Connect timeout
        private void ConnectTimeoutCallback(object state)
        {
            // Fires if OnConnect is still running when DefaultConnectTimeout elapses. The state is
            // that attempt's context, which CancelConnection is asked to abort.
            ConnectionContext connectionContext =
                (ConnectionContext)state;
            CancelConnection(connectionContext);
        }
        #endregion

        #region Check connection methods

        private void CheckConnectionCallback(object state)
        {
            // Runs as a timer callback, so the outer catch swallows every exception. If a connect
            // is still pending, the timer is stopped and Disconnect cancels that attempt.
            // Otherwise, when checks are enabled and the connection is up, it pings with
            // CheckConnectionPingTimeout and disconnects on a failed ping or any error.
            try
            {
                if (IsConnecting)
                {
                    _checkConnectionTimer.Active = false;
                    Disconnect();
                }
                else
                {
                    // Captured before the ping. Example: the value 3 is captured, a reconnect
                    // during a slow ping raises the counter to 4, and Disconnect(3) then leaves
                    // the newer connection alone.
                    int connectionCount = _connectionCount.Value;
                    try
                    {
                        if (AutoCheckConnection)
                        {
                            if (IsConnected)
                            {
                                PingResult pingResult =
                                    Ping(CheckConnectionPingTimeout);
                                if (PingResultEval.IsFailedPing(pingResult))
                                {
                                    _checkConnectionTimer.Active = false;
                                    Disconnect(connectionCount);
                                }
                            }
                        }
                    }
                    catch
                    {
                        _checkConnectionTimer.Active = false;
                        Disconnect(connectionCount);
                    }
                }
            }
            catch
            {
            }
        }

        protected bool CheckConnection()
        {
            Exception ex = null;
            return CheckConnection(ref ex);
        }

        /// <summary>
        /// Called before outgoing calls. If a context is pending, the thread running that connect
        /// just reports IsConnected, and any other thread joins the attempt and waits. Then, if
        /// still not connected, a client with AutoReconnect starts an auto-reconnect; otherwise the
        /// result is false. A failed connect surfaces as ConnectionFailedException rather than
        /// false.
        /// </summary>
        internal bool CheckConnection(ref Exception ex)
        {
            ConnectionContext connectionCtx = _connectionContext;
            if (connectionCtx != null)
            {
                if (connectionCtx.IsReconnectThread())
                {
                    return IsConnected;
                }
                else
                {
                    // Joins the pending attempt. For a host context not yet claimed, this call is
                    // what actually runs the host's connect.
                    Connect(connectionCtx, false);
                }
            }

            if (!IsConnected)
            {
                if (IsClientConnection && AutoReconnect == true)
                {
                    // Only a null connectionCtx makes this start a new attempt. With a context
                    // from the step above, it only re-waits on that finished context.
                    Connect(connectionCtx, true);
                }
                else
                {
                    return false;
                }
            }

            return IsConnected;
        }
        #endregion
        #endregion

        #region Public method to connect and disconnect

        public void Connect()
        {
            Connect(null);
        }

        public void Connect(EventHandler disconnectedCallback)
        {
            try
            {
                // The handler is subscribed before connecting, so it also sees a disconnect right
                // after the connect. If the connect throws, the handler is removed again before
                // rethrowing.
                if (disconnectedCallback != null)
                {
                    Disconnected += disconnectedCallback;
                }
                Connect(_connectionContext, false);
            }
            catch
            {
                if (disconnectedCallback != null)
                {
                    Disconnected -= disconnectedCallback;
                }
                throw;
            }
        }

        private void Connect(ConnectionContext connectionCtx,
            bool isAutoReconnect)
        {
            // Two ways in. With no context, the caller either joins an attempt already pending
            // under the lock, or creates and publishes a new context and runs it itself. With a
            // context, only a host claims and runs it, once; any other caller just waits. Every
            // path then waits and turns a stored failure into ConnectionFailedException, and a
            // failed host disposes itself first.
            bool doConnect = false;

            if (connectionCtx == null)
            {
                lock (_connectLock)
                {
                    connectionCtx = _connectionContext;
                    if (connectionCtx == null)
                    {
                        // Checked only when no attempt is pending. If another thread's connect
                        // finished and cleared the context just before this thread took the lock,
                        // this thread sees IsConnected and throws here instead of returning.
                        if (IsConnected)
                        {
                            throw new InvalidOperationException(
                                "The connection has already been " +
                                "established.");
                        }
                        // A host is connected only through the context made in its constructor, so
                        // reaching this point with no context is refused.
                        if (IsHostConnection)
                        {
                            throw new InvalidOperationException("Connect " +
                                "cannot be called on a host connection.");
                        }
                        doConnect = true;
                        _connectionCount.Increment();
                        connectionCtx = new ConnectionContext(this,
                            isAutoReconnect);
                        Interlocked.Exchange<ConnectionContext>(
                            ref _connectionContext, connectionCtx);
                    }
                }
            }
            else
            {
                lock (_connectLock)
                {
                    // A host claims each context at most once. A second caller passing the same
                    // context skips DoConnect and waits for the first caller.
                    if (IsHostConnection && _claimedHostContext != connectionCtx)
                    {
                        _claimedHostContext = connectionCtx;
                        doConnect = true;
                    }
                }
            }

            if (doConnect)
            {
                // DoConnect runs synchronously on the claiming thread and outside the lock, so
                // waiting callers are not held on _connectLock.
                DoConnect(connectionCtx);
            }

            // Returns at once on the thread that just ran DoConnect, because SetFinished has
            // already been called.
            connectionCtx.WaitForFinish();

            if (connectionCtx.ExceptionResult != null)
            {
                if (IsHostConnection)
                {
                    Dispose();
                }
                throw new ConnectionFailedException(
                    connectionCtx.ExceptionResult);
            }
        }

        private bool IsConnecting
        {
            // True from the moment a context is published until DoConnect clears it. For a host it
            // is also true from construction until its first connect ends.
            get
            {
                return (_connectionContext != null);
            }
        }

        private void DoConnect(ConnectionContext connectionCtx)
        {
            // Runs one connect attempt and always finishes the context. It validates the
            // application name for clients, lets Reconnecting handlers veto an auto-reconnect,
            // pauses the health timer, and hooks the parent. Then it runs OnConnect under a
            // timeout, restarts the timer if enabled and raises Connected. Any exception,
            // including one from a Connected handler, becomes ExceptionResult instead of escaping.
            try
            {
                if (IsClientConnection)
                {
                    if (String.IsNullOrEmpty(ApplicationName))
                    {
                        throw new ArgumentNullException("ApplicationName",
                            "The application name must be specified in " +
                            "client connection.");
                    }
                }
                // when auto reconnecting, check to see if it's ok to connect
                if (connectionCtx.IsAutoReconnect)
                {
                    // A veto stores OperationCanceledException, which Connect rethrows wrapped in
                    // ConnectionFailedException. The finally below still finishes the context.
                    CancelEventArgs e = new CancelEventArgs(false);
                    OnReconnecting(e);
                    if (e.Cancel)
                    {
                        connectionCtx.ExceptionResult =
                            new OperationCanceledException();
                        return;
                    }
                }

                // Stopped so CheckConnectionCallback does not ping or disconnect while OnConnect
                // is in progress.
                _checkConnectionTimer.Active = false;

                AddParentConnectionCallbacks();

                // The timer is disposed as soon as OnConnect returns or throws. If OnConnect
                // outlasts DefaultConnectTimeout, ConnectTimeoutCallback cancels it.
                using (TimeoutTimer timeoutTimer = new TimeoutTimer(
                   new TimerCallback(ConnectTimeoutCallback),
                   DefaultConnectTimeout, connectionCtx))
                {
                    OnConnect(connectionCtx);
                }

                if (AutoCheckConnection)
                {
                    // The interval is reapplied here in case it changed while disconnected.
                    _checkConnectionTimer.Interval = CheckConnectionInterval;
                    _checkConnectionTimer.Active = true;
                }
                else
                {
                    _checkConnectionTimer.Active = false;
                }

                OnConnected(new ConnectedEventArgs(connectionCtx));
            }
            catch (Exception ex)
            {
                connectionCtx.ExceptionResult = ex;
                if (ParentConnection != null)
                {
                    RemoveParentConnectionCallbacks();
                }
            }
            finally
            {
                // The context is finished before _connectionContext is cleared. A thread that
                // still sees the context then waits on it and returns at once with the result,
                // instead of starting a second attempt.
                connectionCtx.SetFinished();
                Interlocked.Exchange<ConnectionContext>(
                    ref _connectionContext, null);
            }
        }

        protected virtual void OnConnected(ConnectedEventArgs e)
        {
            // Copied to a local so a concurrent unsubscribe cannot null the field between the
            // check and the call.
            ConnectedHandler temp = ConnectedCallbacks;
            if (temp != null)
            {
                temp(this, e);
            }
        }

        private void Disconnect(int connectionCount)
        {
            // A connectionCount of -1 means unconditional, as used by the public Disconnect. Any
            // other value disconnects only if no newer client connect has started since it was
            // captured. When not connected, an unconditional call cancels a pending connect
            // instead. Exceptions from the subclass are swallowed.
            try
            {
                if (IsConnected)
                {
                    if (connectionCount == -1 ||
                        connectionCount == _connectionCount.Value)
                    {
                        PerformDisconnect();
                    }
                }
                else if (connectionCount == -1 &&
                    _connectionContext != null)
                {
                    CancelConnection(_connectionContext);
                }
            }
            catch
            {
            }
        }

        public void Disconnect()
        {
            Disconnect(-1);
        }

        protected virtual void OnDisconnected(EventArgs e)
        {
            // Stops the health timer, runs the handlers with their exceptions swallowed, and
            // finally disposes a host connection. A multicast delegate stops at the first handler
            // that throws, so such a handler keeps later ones from running.
            _checkConnectionTimer.Active = false;

            try
            {
                EventHandler temp = DisconnectedCallbacks;
                if (temp != null)
                {
                    temp(this, e);
                }
            }
            catch
            {
            }
            finally
            {
                if (IsHostConnection)
                {
                    Dispose();
                }
            }
        }

        protected virtual void OnReconnecting(CancelEventArgs e)
        {
            // Handlers share one CancelEventArgs, and the Cancel value left by the last handler
            // decides, so a later handler can undo an earlier veto.
            CancelEventHandler temp = ReconnectingCallbacks;
            if (temp != null)
            {
                temp(this, e);
            }
        }
        #endregion
    }
}
