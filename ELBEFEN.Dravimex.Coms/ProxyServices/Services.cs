/*
 * Hands out transparent proxies for service types and describes service classes through
 * reflection. A proxy created by Service.CreateProxy sends each call to ServiceProxy.Invoke.
 * Invoke wraps the remoting message in a ProxyMethodCall and passes it to an explicit connection
 * or the default one. ServiceInfo gathers a concrete Service subclass's public instance methods
 * into a name-keyed collection and creates one real service object on demand. Each
 * ServiceMethodInfo keeps its attributes and its interceptors sorted by InterceptionOrder, and
 * runs them forward for preprocessing and backward for postprocess, catch and finally. A
 * MethodCallState carries the result, the exception, the stop flag and how far preprocessing got.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Remoting.Proxies;
using System.Runtime.Remoting.Messaging;

namespace ELBEFEN.Dravimex.Coms.ProxyServices
{
	public abstract class Service : MarshalByRefObject
	{
		/// <summary>
		/// Every overload funnels into the private CreateProxy; a null target name lets
		/// ServiceProxy derive one from the type, and a null connection makes each call use the
		/// default connection.
		/// </summary>
		public static TService CreateProxy<TService>()
		{
			return (TService)CreateProxy(typeof(TService), null, null);
		}

		public static TService CreateProxy<TService>(string serviceTargetName)
		{
			return (TService)CreateProxy(typeof(TService), serviceTargetName, null);
		}

		public static TService CreateProxy<TService>(string serviceTargetName, RadixConnection connection)
		{
			return (TService)CreateProxy(typeof(TService), serviceTargetName, connection);
		}

		public static TService CreateProxy<TService>(RadixConnection connection)
		{
			return (TService)CreateProxy(typeof(TService), null, connection);
		}

		private static object CreateProxy(Type serviceType, string serviceTargetName, RadixConnection connection)
		{
			return new ServiceProxy(serviceType, serviceTargetName, connection).GetTransparentProxy();
		}

		protected Service()
		{
			throw new ApplicationException("This class cannot be instantiated directly. You must use the static Activate method.");
		}

		internal void InternalInitialize()
		{
			OnInitialize();
		}

		protected virtual void OnInitialize()
		{
		}

		/// <summary>
		/// Returning null gives the remoting object an infinite lease, so it is not disconnected
		/// when a lease would expire.
		/// </summary>
		public override object InitializeLifetimeService()
		{
			return null;
		}

		public override System.Runtime.Remoting.ObjRef CreateObjRef(Type requestedType)
		{
			return new System.Runtime.Remoting.ObjRef(this, requestedType);
		}
	}

	public class ServiceInfo
	{
		private ServiceEngine _serviceEngine;
		private Type _serviceType;
		private ServiceMethodInfoCollection _methods;
		/// <summary>
		/// The list is sorted ordinally so the BinarySearch in the constructor, which uses the same
		/// comparer, can find names; adding an entry out of order or with another comparer would
		/// let that method slip into the service.
		/// </summary>
		private static readonly List<string> ExcludedMethods = CreateExcludedMethodsList();
		private Service _serviceObject;

		private static List<string> CreateExcludedMethodsList()
		{
			List<string> list = new List<string>(new string[]{
				"CreateObjRef",
				"Equals",
				"get_ServiceInfo",
				"GetHashCode",
				"InitializeLifetimeService",
				"GetLifetimeService",
				"GetType"
				});
			list.Sort(StringComparer.Ordinal);
			return list;
		}

		protected internal ServiceInfo(ServiceEngine serviceEngine, Type serviceType)
		{
			if (!typeof(Service).IsAssignableFrom(serviceType))
			{
				throw new ApplicationException(serviceType.FullName + " must inherit from Service.");
			}
			if (serviceType.IsAbstract)
			{
				throw new ApplicationException(serviceType.FullName + " cannot be abstract.");
			}
			_serviceEngine = serviceEngine;
			_serviceType = serviceType;
			// GetMethods also returns inherited public methods and property accessors, so anything
			// not in ExcludedMethods, for example ToString, becomes a service method.
			List<System.Reflection.MethodInfo> methodInfoList = new List<System.Reflection.MethodInfo>(_serviceType.GetMethods(System.Reflection.BindingFlags.Public | System.Reflection.BindingFlags.Instance));
			List<ServiceMethodInfo> list = new List<ServiceMethodInfo>(methodInfoList.Count);
			for (int i = 0; i <= methodInfoList.Count - 1; i++)
			{
				if (ExcludedMethods.BinarySearch(methodInfoList[i].Name, StringComparer.Ordinal) < 0)
				{
					ServiceMethodInfo m = this.ServiceEngine.CreateServiceMethodInfo(this, methodInfoList[i]);
					list.Add(m);
				}
			}
			// The collection throws if two kept methods share a name ignoring case, so an
			// overloaded service type fails here.
			_methods = new ServiceMethodInfoCollection(list);
		}

		public ServiceEngine ServiceEngine
		{
			get { return _serviceEngine; }
		}

		public ServiceMethodInfoCollection Methods
		{
			get { return _methods; }
		}

		public Type ServiceType
		{
			get { return _serviceType; }
		}

		/// <summary>
		/// Double-checked locking: the outer check skips the lock once the object exists, the inner
		/// check stops a second thread from creating another after waiting, and
		/// Interlocked.Exchange publishes the reference with a full fence; if creation throws the
		/// field stays null and the next call retries.
		/// </summary>
		public Service GetRealServiceObject()
		{
			if (_serviceObject == null)
			{
				lock (this)
				{
					//Thread race
					if (_serviceObject == null)
					{
						System.Threading.Interlocked.Exchange(ref _serviceObject, CreateRealServiceObject());
					}
				}
			}
			return _serviceObject;
		}

		protected virtual Service CreateRealServiceObject()
		{
			return this.ServiceEngine.CreateRealServiceObject(this);
		}
	}

	public class ServiceMethodInfo
	{
		private ServiceInfo _owner;
		private System.Reflection.MethodInfo _methodInfo;
		/// <summary>
		/// Starts as a writable List and is swapped for a read-only wrapper at the end of the
		/// constructor, after which WritableAttributes yields null, so AddAttribute only works
		/// while the constructor is running.
		/// </summary>
		private IList<ServiceMethodAttribute> _attribs;
		private IList<ServiceMethodInterceptionAttribute> _interceptors;

		//The following members should only be accessed by the engine (Exact thread safety may not be critical on them)
		internal bool IsValueCached;
		internal object CachedValue;
		internal object[] CachedArguments;

		/// <summary>
		/// Order matters: declared attributes are collected first, then PostAttributeInitialization
		/// may add more, then both lists are frozen; the virtual hooks run before any subclass
		/// constructor body, so subclass fields are not yet set there.
		/// </summary>
		protected internal ServiceMethodInfo(ServiceInfo owner, System.Reflection.MethodInfo methodInfo)
		{
			this._owner = owner;
			this._methodInfo = methodInfo;
			this._attribs = new List<ServiceMethodAttribute>();
			this._interceptors = new List<ServiceMethodInterceptionAttribute>();
			Init();
			PostAttributeInitialization();
			this._attribs = this.WritableAttributes.AsReadOnly();
			this._interceptors = this.WritableInterceptors.AsReadOnly();
		}

		private List<ServiceMethodAttribute> WritableAttributes
		{
			get { return _attribs as List<ServiceMethodAttribute>; }
		}

		private List<ServiceMethodInterceptionAttribute> WritableInterceptors
		{
			get { return _interceptors as List<ServiceMethodInterceptionAttribute>; }
		}

		private void Init()
		{
			// With inherit set to true, attributes on overridden base methods are included as
			// well.
			foreach (ServiceMethodAttribute attrib in _methodInfo.GetCustomAttributes(
				typeof(ServiceMethodAttribute), true))
			{
				this.AddAttribute(attrib);
			}
		}

		protected void AddAttribute(ServiceMethodAttribute attribute)
		{
			this.WritableAttributes.Add(attribute);
			if (attribute is ServiceMethodInterceptionAttribute)
			{
				this.InsertInterceptor((ServiceMethodInterceptionAttribute)attribute);
			}
			this.ProcessAttributeInitialization(attribute);
		}

		/// <summary>
		/// Stable ordered insert: with orders 1 and 3 present, a new 2 lands between them and a new
		/// 3 after the existing 3, so equal orders keep the order they were added in.
		/// </summary>
		private void InsertInterceptor(ServiceMethodInterceptionAttribute attrib)
		{
			for (int i = 0; i <= this.WritableInterceptors.Count - 1; i++)
			{
				if (attrib.InterceptionOrder < this.WritableInterceptors[i].InterceptionOrder)
				{
					this.WritableInterceptors.Insert(i, attrib);
					return;
				}
			}
			this.WritableInterceptors.Add(attrib);
		}

		protected virtual void ProcessAttributeInitialization(ServiceMethodAttribute attribute)
		{
		}

		protected virtual void PostAttributeInitialization()
		{
		}

		public ServiceInfo Owner
		{
			get { return _owner; }
		}

		public System.Reflection.MethodInfo MethodInfo
		{
			get { return _methodInfo; }
		}

		protected ICollection<ServiceMethodAttribute> Attributes
		{
			get { return _attribs; }
		}

		protected ICollection<ServiceMethodInterceptionAttribute> Interceptors
		{
			get { return _interceptors; }
		}
		public class MethodCallState
		{
			private ServiceMethodInfo _method;
			private RadixConnection _sourceConnection;
			private ProxyMethodCall _methodCall;
			private object _returnValue;
			private Exception _returnException;
			private bool _continue = true;
			/// <summary>
			/// -1 means no interceptor has finished preprocessing; the index of the last one that
			/// did is stored here so unwinding touches only those.
			/// </summary>
			internal int InterceptorReached = -1;
			protected internal MethodCallState(ServiceMethodInfo method, RadixConnection sourceConnection, ProxyMethodCall methodCall)
			{
				_method = method;
				_sourceConnection = sourceConnection;
				_methodCall = methodCall;
			}

			[System.Diagnostics.DebuggerHidden()]
			public object ReturnValue
			{
				// Reading the value rethrows a stored exception, so check IsExceptionReturn first;
				// setting an exception does not clear an earlier value.
				get
				{
					if (this.IsExceptionReturn)
					{
						throw _returnException;
					}
					return _returnValue;
				}
				set { _returnValue = value; }
			}

			public void SetException(Exception ex)
			{
				_returnException = ex;
			}

			public bool IsExceptionReturn
			{
				//We are using a using of type object arguments that means we can't track 
				//if a exception is being returned by examining what type the parameters were
				get { return _returnException != null; }
			}

			public Exception ReturnException
			{
				get { return _returnException; }
			}

			public bool ContinueProcessing
			{
				get { return _continue; }
				set { _continue = value; }
			}

			public ServiceMethodInfo Method
			{
				get { return _method; }
			}

			public RadixConnection SourceConnection
			{
				get { return _sourceConnection; }
			}

			public ServiceInfo ServiceInfo
			{
				get { return _method.Owner; }
			}

			public ProxyMethodCall MethodCall
			{
				get { return _methodCall; }
			}

			public object[] Arguments
			{
				get
				{
					return _methodCall.GetArguments();
				}
			}
		}

		public virtual MethodCallState CreateMethodCallState(RadixConnection sourceConnection, ProxyMethodCall methodCall)
		{
			return new MethodCallState(this, sourceConnection, methodCall);
		}

		/// <summary>
		/// InterceptorReached is set only after an interceptor returns, so if interceptor i throws
		/// it still holds i-1. With three interceptors where the second clears ContinueProcessing,
		/// the third is skipped and InterceptorReached ends at 1, so postprocessing runs indexes 1
		/// and 0.
		/// </summary>
		public virtual void MethodCallPreprocess(MethodCallState state)
		{
			for (int i = 0; i <= _interceptors.Count - 1; i++)
			{
				_interceptors[i].MethodCallPreprocess(state);
				state.InterceptorReached = i;
				if (!state.ContinueProcessing)
				{
					return;
				}
			}
		}

		/// <summary>
		/// Walks back from the last preprocessed interceptor to the first, then resets to -1 so a
		/// later catch pass does not repeat them.
		/// </summary>
		public virtual void MethodCallPostprocess(MethodCallState state)
		{
			int startInterceptorIndex = state.InterceptorReached;
			for (int i = startInterceptorIndex; i >= 0; i += -1)
			{
				_interceptors[i].MethodCallPostprocess(state);
				state.InterceptorReached = i;
			}
			state.InterceptorReached = -1;
		}

		public virtual void MethodCallCatch(MethodCallState state, Exception ex)
		{
			int startInterceptorIndex = state.InterceptorReached;
			for (int i = startInterceptorIndex; i >= 0; i += -1)
			{
				_interceptors[i].MethodCallCatch(state, ex);
				state.InterceptorReached = i;
			}
			state.InterceptorReached = -1;
		}

		/// <summary>
		/// Unlike postprocess and catch, this runs every interceptor in reverse regardless of
		/// InterceptorReached. Exceptions are held so all of them still run, and the one from the
		/// highest index is rethrown at the end.
		/// </summary>
		public virtual void MethodCallFinally(MethodCallState state)
		{
			Exception firstException = null;
			for (int i = _interceptors.Count - 1; i >= 0; i += -1)
			{
				try
				{
					_interceptors[i].MethodCallFinally(state);
				}
				catch (Exception ex)
				{
					if (firstException == null)
					{
						firstException = ex;
					}
				}
			}
			if (firstException != null)
			{
				//Rethrow the first exception
				throw firstException;
			}
		}
	}

	public class ServiceMethodInfoCollection
	{
		private SortedList<string, ServiceMethodInfo> _list;

		internal ServiceMethodInfoCollection(IList<ServiceMethodInfo> list)
		{
			// Uniqueness is checked ignoring case, but the SortedList uses the default string
			// comparer, so FindMethod and the indexer need the exact casing.
			_list = new SortedList<string, ServiceMethodInfo>(list.Count);
			Dictionary<string, string> names = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
			foreach (ServiceMethodInfo m in list)
			{
				if (names.ContainsKey(m.MethodInfo.Name))
				{
					throw new ApplicationException(string.Format("Overloaded function name {0} not allowed in {1}.", m.MethodInfo.Name, m.MethodInfo.DeclaringType.FullName));
				}
				_list.Add(m.MethodInfo.Name, m);
				names.Add(m.MethodInfo.Name, m.MethodInfo.Name);
			}
		}

		/// <summary>
		/// Returns null for an unknown name instead of throwing, and so does the indexer.
		/// </summary>
		public ServiceMethodInfo FindMethod(string methodName)
		{
			ServiceMethodInfo method;
			if (_list.TryGetValue(methodName, out method))
			{
				return method;
			}
			return null;
		}

		public ServiceMethodInfo this[string methodName]
		{
			get
			{
				ServiceMethodInfo method;
				if (_list.TryGetValue(methodName, out method))
				{
					return method;
				}
				return null;
			}
		}
	}

	public class ServiceProxy : RealProxy
	{
		private string _serviceTargetName;
		private Type _interfaceImplementation;
		private RadixConnection _connection;

		/// <summary>
		/// An explicit target name wins; otherwise an interface takes its name from
		/// ServiceTargetAttribute and a class uses its full type name.
		/// </summary>
		internal ServiceProxy(Type serviceType, string serviceTargetName, RadixConnection connection) : base(serviceType)
		{
			if (string.IsNullOrEmpty(serviceTargetName))
			{
				//Look for a ServiceTargetAttribute, if type is interface
				if (serviceType.IsInterface)
				{
					_serviceTargetName = ServiceTargetAttribute.GetServiceTargetName(serviceType);
				}
				else
				{
					_serviceTargetName = serviceType.FullName;
				}
			}
			else
			{
				_serviceTargetName = serviceTargetName;
			}
			// Left null for class types, so InterfaceImplementation is set only when the proxied
			// type is an interface.
			if (serviceType.IsInterface)
			{
				_interfaceImplementation = serviceType;
			}

			_connection = connection;
		}

		public string ServiceTargetName
		{
			get { return _serviceTargetName; }
		}

		public Type InterfaceImplementation
		{
			get { return _interfaceImplementation; }
		}

		public RadixConnection Connection
		{
			get { return _connection; }
		}

		/// <summary>
		/// Only method calls are handled; GetType with no arguments is answered locally with the
		/// proxied type, and the connection is resolved on every call so a proxy without one
		/// follows whatever DefaultConnection is at that moment.
		/// </summary>
		public override IMessage Invoke(IMessage msg)
		{
			IMethodCallMessage methodCall = (msg as IMethodCallMessage);
			if (methodCall==null) {
				throw new NotSupportedException();
			}
			if (methodCall.MethodName == "GetType" && methodCall.ArgCount == 0)
			{
				return new ReturnMessage(this.GetProxiedType(), null, 0, methodCall.LogicalCallContext, methodCall);
			}
			RadixConnection conn = _connection;
			if (conn == null)
			{
				conn = RadixConnection.DefaultConnection;
			}
			ProxyMethodCall proxyMethodCall = conn.ServiceEngine.CreateMethodCall(this, methodCall);
			return conn.InternalProcessProxyInvoke(this, proxyMethodCall, methodCall);
		}
	}
}
