/*
 * Carries service calls between connections and resolves them to methods on local service objects.
 * On the calling side SendStreamServiceCall writes a version, an attachments block and the
 * ProxyMethodCall, then reads the reply in the same shape. On the called side
 * ReceiveStreamServiceCall reads that request, hands it to the connection and writes back the
 * ProxyMethodReturn. ProcessLocalServiceCall finds the target method and runs it through
 * preprocess, invoke, postprocess, catch and finally steps, recording any failure in the call
 * state. ServiceRegistry maps case-insensitive target names to lazily built ServiceInfo.
 */
using System;
using System.Collections.Generic;
using System.Reflection;
using System.Runtime.Remoting.Messaging;
using System.Runtime.Serialization;

using ELBEFEN.Dravimex.Coms.Serialization;
using ELBEFEN.Dravimex.Coms.Serialization.BinarySerialization;
using ELBEFEN.Dravimex.Coms.Transmission;

namespace ELBEFEN.Dravimex.Coms.ProxyServices
{
	public class ServiceEngine
	{
		public const int TransmissionVersion = 0x01;

		#region Constructors

		/// <summary>
		/// Protected, so outside code gets an engine only through DefaultInstance or a subclass
		/// that overrides the virtual hooks.
		/// </summary>
		protected ServiceEngine()
		{
		}

		#endregion Constructors

		protected internal virtual void ProcessRemoteChannelStream(StreamBasedRadixConnection connection, ChannelStream stream, byte channelType, ref bool closeChannel)
		{
			connection.OnProcessRemoteChannelStream(stream, channelType, ref closeChannel);
		}

		public virtual ProxyMethodCall CreateMethodCall(ServiceProxy proxy, IMethodCallMessage msg)
		{
			return new ProxyMethodCall(proxy, msg);
		}

		protected internal virtual ServiceInfo CreateServiceInfo(Type serviceType)
		{
			return new ServiceInfo(this, serviceType);
		}

		protected internal virtual ServiceMethodInfo CreateServiceMethodInfo(ServiceInfo serviceInfo, MethodInfo methodInfo)
		{
			return new ServiceMethodInfo(serviceInfo, methodInfo);
		}

		protected internal virtual Service CreateRealServiceObject(ServiceInfo serviceInfo)
		{
			// GetUninitializedObject creates the service without running any of its constructors,
			// and InternalInitialize does the setup instead.
			Service result = (Service)FormatterServices.GetUninitializedObject(serviceInfo.ServiceType);
			result.InternalInitialize();
			return result;
		}

		/// <summary>
		/// Send a service request. Called by services on the client side.
		/// </summary>
		/// <param name="stream">Stream</param>
		protected internal virtual ProxyMethodReturn SendStreamServiceCall(RadixConnection sendToConnection, ProxyMethodCall methodCall, System.IO.Stream stream, object callState)
		{
			try
			{
				SerializationWriter w = new BinaryWriter(stream);
				w.WritePositiveInteger(TransmissionVersion);
				// Attachments go in their own sub-stream, which the using block closes before the
				// call is written. The base hook writes just a zero.
				using (System.IO.Stream attachmentsStream = w.OpenWriteStream())
				{
					SerializationWriter attachmentsWriter = new BinaryWriter(attachmentsStream);
					this.OnSerializeOutgoingServiceCallAttachments(sendToConnection, methodCall, attachmentsWriter, callState);
				}
				w.WriteSerializableObject(methodCall);
				// Flush pushes the whole request out before the blocking read of the reply.
				stream.Flush();

				SerializationReader r = new BinaryReader(stream);
				int rVersion = r.ReadPositiveInteger();
				using (System.IO.Stream attachmentsStream = r.OpenReadStream())
				{
					SerializationReader attachmentsReader = new BinaryReader(attachmentsStream);
					this.OnDeserializeOutgoingServiceCallAttachments(sendToConnection, methodCall, attachmentsReader, callState);
				}

				ProxyMethodReturn methodReturn = r.ReadSerializableObject<ProxyMethodReturn>();
				// A failure raised by the remote method is reported with handledNormally true and
				// is still returned rather than thrown, so ReturnValue rethrows it for the caller.
				// Transport or parse failures go through the catch with false and propagate.
				if (methodReturn.IsExceptionReturn == true)
				{
					this.OnSendStreamServiceCallException(sendToConnection, methodCall, callState, methodReturn.ReturnException, true);
				}
				return methodReturn;
			}
			catch (Exception ex)
			{
				this.OnSendStreamServiceCallException(sendToConnection, methodCall, callState, ex, false);
				throw;
			}
		}

		protected virtual void OnSendStreamServiceCallException(RadixConnection sendToConnection, ProxyMethodCall methodCall, Object callState, Exception ex, bool handledNormally)
		{
		}

		protected virtual void OnSerializeOutgoingServiceCallAttachments(RadixConnection sendToConnection, ProxyMethodCall methodCall, SerializationWriter writer, object callState)
		{
			writer.WritePositiveInteger(0);
		}

		protected virtual void OnDeserializeOutgoingServiceCallAttachments(RadixConnection sendToConnection, ProxyMethodCall methodCall, SerializationReader reader, object callState)
		{
		}

		protected internal virtual void ReceiveStreamServiceCall(RadixConnection receiveFromConnection, System.IO.Stream stream, object callState)
		{
			// Stays null if reading fails before the header is parsed, so the exception hook may
			// receive null.
			ProxyMethodCall methodCall = null;
			try
			{
				SerializationReader r = new BinaryReader(stream);
				int rVersion = r.ReadPositiveInteger();
				using (System.IO.Stream attachmentsStream = r.OpenReadStream())
				{
					SerializationReader attachmentsReader = new BinaryReader(attachmentsStream);
					this.OnDeserializeIncomingServiceCallAttachments(receiveFromConnection, attachmentsReader, callState);
				}
				// Only the header is read here; the arguments are pulled from r when the call
				// pipeline first asks for them.
				methodCall = ProxyMethodCall.ReadHeader(r);
				ProxyMethodReturn methodReturn = receiveFromConnection.ProcessMethodCallFromRemote(this, methodCall, callState);

				SerializationWriter w = new BinaryWriter(stream);
				w.WritePositiveInteger(TransmissionVersion);
				using (System.IO.Stream attachmentsStream = w.OpenWriteStream())
				{
					SerializationWriter attachmentsWriter = new BinaryWriter(attachmentsStream);
					this.OnSerializeIncomingServiceCallAttachments(receiveFromConnection, attachmentsWriter, callState);
				}
				// The hook runs before the reply is written, with the method's own exception
				// flagged as handled normally.
				if (methodReturn.IsExceptionReturn == true)
				{
					this.OnReceiveStreamServiceCallException(receiveFromConnection, methodCall, callState, methodReturn.ReturnException, true);
				}
				w.WriteSerializableObject(methodReturn);
			}
			catch (Exception ex)
			{
				this.OnReceiveStreamServiceCallException(receiveFromConnection, methodCall, callState, ex, false);
				throw;
			}
		}

		protected virtual void OnReceiveStreamServiceCallException(RadixConnection receiveFromConnection, ProxyMethodCall methodCall, object callState, Exception ex, bool handledNormally)
		{
		}

		protected virtual void OnDeserializeIncomingServiceCallAttachments(RadixConnection receiveFromConnection, SerializationReader reader, object callState)
		{
		}

		protected virtual void OnSerializeIncomingServiceCallAttachments(RadixConnection receiveFromConnection, SerializationWriter writer, object callState)
		{
			writer.WritePositiveInteger(0);
		}

		public ProxyMethodReturn ProcessLocalServiceCall(RadixConnection sourceConnection, ProxyMethodCall methodCall, ServiceInfo methodCallServiceInfo, object callState)
		{
			if (methodCallServiceInfo == null)
			{
				throw new ServiceNotFoundException(methodCall.ServiceTargetName);
			}

			ServiceMethodInfo svcMethodInfo = null;

			// Without an interface type, the method is looked up by its own name.
			if (methodCall.InterfaceImplementation == null)
			{
				svcMethodInfo = methodCallServiceInfo.Methods.FindMethod(methodCall.MethodName);
			}
			else
			{
				// GetInterfaceMap pairs each interface method with the class method that
				// implements it, and throws if the service type does not implement the interface.
				// Matching is by name only, so among overloads the first one listed wins.
				// FindMethod receives the class method's name, which for an explicit
				// implementation of ICalc.Add is the qualified form, such as Ns.ICalc.Add.
				System.Reflection.InterfaceMapping ifaceMap = methodCallServiceInfo.ServiceType.GetInterfaceMap(methodCall.InterfaceImplementation);
				if (ifaceMap.InterfaceMethods != null)
				{
					for (int i = 0; i < ifaceMap.InterfaceMethods.Length; i++)
					{
						MethodInfo ifaceMethod = ifaceMap.InterfaceMethods[i];
						if (ifaceMethod.Name == methodCall.MethodName)
						{
							svcMethodInfo = methodCallServiceInfo.Methods.FindMethod(ifaceMap.TargetMethods[i].Name);
							break;
						}
					}
				}
			}

			if (svcMethodInfo == null)
			{
				throw new ServiceMethodNotFoundException(methodCall.ServiceTargetName, methodCall.MethodName);
			}

			// Runs before the call state exists, so a subclass can act on the resolved method or
			// throw to stop the call.
			this.OnMethodResolved(sourceConnection, methodCall, svcMethodInfo, callState);

			ServiceMethodInfo.MethodCallState mcState = svcMethodInfo.CreateMethodCallState(sourceConnection, methodCall);
			this.OnProcessLocalServiceCall(mcState);
			// Any failure during the call was stored in mcState, so the return carries it as an
			// exception result.
			return new ProxyMethodReturn(mcState);
		}

		protected virtual void OnMethodResolved(RadixConnection sourceConnection, ProxyMethodCall methodCall, ServiceMethodInfo methodInfo, object callState)
		{
		}

		protected virtual void OnProcessLocalServiceCall(ServiceMethodInfo.MethodCallState methodCallState)
		{
			try
			{
				try
				{
					this.OnPreprocessMethodCall(methodCallState);
					// A preprocess step can set ContinueProcessing to false with ReturnValue
					// already filled, as CacheAttribute does on a hit. The real method is then
					// skipped, but postprocess still runs.
					if (methodCallState.ContinueProcessing)
					{
						// The actual method call using the realService Object
						methodCallState.ReturnValue = InvokeMethod(methodCallState.Method, methodCallState.MethodCall.GetArguments());
					}
					this.OnPostprocessMethodCall(methodCallState);
				}
				catch (Exception ex)
				{
					// MethodInfo.Invoke wraps the service's own exception in a
					// TargetInvocationException, and unwrapping stores the real one, so a thrown
					// ArgumentException reaches the caller as an ArgumentException. The exception
					// is kept in the state and not rethrown; only a failure inside the catch hook
					// itself escapes.
					Exception realException = GetException(ex);
					methodCallState.SetException(realException);
					this.OnMethodCallException(methodCallState, realException);
				}
			}
			finally
			{
				// Runs whether the call succeeded, failed or was skipped.
				this.OnMethodCallFinally(methodCallState);
			}
		}

		/// <summary>
		/// Allows subsclasses of ServiceEngine to act as interceptors for Service methods
		/// </summary>
		/// <param name="state"></param>
		protected virtual void OnPreprocessMethodCall(ServiceMethodInfo.MethodCallState state)
		{
			state.Method.MethodCallPreprocess(state);
		}

		/// <summary>
		/// Allows subsclasses of ServiceEngine to act as interceptors for Service methods
		/// </summary>
		/// <param name="state"></param>
		protected virtual void OnPostprocessMethodCall(ServiceMethodInfo.MethodCallState state)
		{
			state.Method.MethodCallPostprocess(state);
		}

		protected virtual void OnMethodCallException(ServiceMethodInfo.MethodCallState state, Exception ex)
		{
			state.Method.MethodCallCatch(state, ex);
		}

		protected virtual void OnMethodCallFinally(ServiceMethodInfo.MethodCallState state)
		{
			state.Method.MethodCallFinally(state);
		}

		#region Support Methods

		private object InvokeMethod(ServiceMethodInfo method, object[] parameters)
		{
			// Invoked on the owning service's real object, with the arguments already pulled from
			// the method call.
			return method.MethodInfo.Invoke(method.Owner.GetRealServiceObject(), parameters);
		}

		protected internal Exception GetException(Exception ex)
		{
			// Recurses through nested wrappers; a TargetInvocationException with no inner
			// exception is returned as it is.
			if (ex is TargetInvocationException && ex.InnerException != null)
			{
				return this.GetException(ex.InnerException);
			}
			return ex;
		}

		#endregion

		/// <summary>
		/// Shared default engine that has only the base hooks.
		/// </summary>
		public static readonly ServiceEngine DefaultInstance = new ServiceEngine();
	}

	/// <summary>ServiceInvocationException is used to relay exceptions from service calls on remote machines.</summary>
	[System.Serializable]
	public class ServiceInvocationException : Exception
	{
		/// <summary>
		/// Holds the remote exception's full ToString text, which ToString returns in place of the
		/// local stack trace.
		/// </summary>
		private string _toStringValue;

		internal ServiceInvocationException(string message, string toStringValue) : base(message)
		{
			_toStringValue = toStringValue;
		}

		public override string ToString()
		{
			return _toStringValue;
		}
	}

	[System.Serializable]
	public class ServiceNotFoundException : Serialization.SerializableException
	{
		private string _serviceTargetName;

		#region Constructors

		protected ServiceNotFoundException() : base()
		{
		}

		public ServiceNotFoundException(string serviceTargetName) : base()
		{
			_serviceTargetName = serviceTargetName;
		}

		#endregion Constructors

		#region Properties

		public override string Message
		{
			get
			{
				// Without a target name, the base message is used.
				if (string.IsNullOrEmpty(_serviceTargetName) == true)
				{
					return base.Message;
				}
				return string.Format("The service target '{0}' was not found.", _serviceTargetName);
			}
		}

		public string ServiceTargetName
		{
			get
			{
				return _serviceTargetName;
			}
		}

		#endregion Properties

		/// <summary>
		/// Writes the base fields first, then the name, and OnDeserialize reads them in the same
		/// order. ServiceMethodNotFoundException appends its method name after this.
		/// </summary>
		protected override void OnSerialize(SerializationWriter writer, object state)
		{
			base.OnSerialize(writer, state);
			writer.WriteString(_serviceTargetName);
		}

		protected override void OnDeserialize(SerializationReader reader, object state)
		{
			base.OnDeserialize(reader, state);
			_serviceTargetName = reader.ReadString();
		}
	}

	[System.Serializable]
	public class ServiceMethodNotFoundException : ServiceNotFoundException
	{
		private string _methodName;

		#region Constructors

		protected ServiceMethodNotFoundException() : base()
		{
		}

		public ServiceMethodNotFoundException(string serviceTargetName, string methodName)
			: base(serviceTargetName)
		{
			_methodName = methodName;
		}

		#endregion Constructors

		public override string Message
		{
			get
			{
				if (string.IsNullOrEmpty(_methodName) == true)
				{
					return base.Message;
				}
				// For target Calc and method Add, this gives: The method 'Add' on service target
				// 'Calc' was not found.
				return string.Format("The method '{0}' on service target '{1}' was not found.", _methodName, this.ServiceTargetName);
			}
		}

		protected override void OnSerialize(SerializationWriter writer, object state)
		{
			base.OnSerialize(writer, state);
			writer.WriteString(_methodName);
		}

		protected override void OnDeserialize(SerializationReader reader, object state)
		{
			base.OnDeserialize(reader, state);
			_methodName = reader.ReadString();
		}
	}


	/// <summary>Provides access to remote objects.</summary>
	public class ServiceRegistry
	{
		/// <summary>
		/// Never changed after it is published. RegisterServiceTypes builds a copy and swaps the
		/// reference, so GetServiceInfo reads a consistent snapshot without a lock.
		/// </summary>
		private Dictionary<string, ServiceInfoContainer> _services;

		/// <summary>
		/// One container is stored under both the type's full name and its target name, so both
		/// keys share one lazily built ServiceInfo.
		/// </summary>
		private class ServiceInfoContainer
		{
			public readonly Type ServiceType;
			private ServiceInfo _serviceInfo;

			public ServiceInfoContainer(Type serviceType)
			{
				this.ServiceType = serviceType;
			}

			public ServiceInfo GetServiceInfo(ServiceEngine serviceEngine)
			{
				// Double-checked: the first engine to ask builds the info under the lock, and
				// later calls get that same instance whichever engine they pass.
				if (_serviceInfo == null)
				{
					lock (this)
					{
						if (_serviceInfo == null)
						{
							System.Threading.Interlocked.Exchange<ServiceInfo>(ref _serviceInfo, serviceEngine.CreateServiceInfo(this.ServiceType));
						}
					}
				}
				return _serviceInfo;
			}
		}

		#region Constructors

		public ServiceRegistry() : this(null)
		{
		}

		private object _servicesSetLock = new object();

		public ServiceRegistry(Type[] serviceTypes)
		{
			Dictionary<string, ServiceInfoContainer> services;
			// A null or empty type list gives an empty registry, and a name conflict throws here
			// before _services is set.
			if (serviceTypes != null && serviceTypes.Length > 0)
			{
				services = new Dictionary<string, ServiceInfoContainer>(serviceTypes.Length, StringComparer.OrdinalIgnoreCase);
				this.RegisterServiceTypes(services, serviceTypes);
			}
			else
			{
				services = new Dictionary<string, ServiceInfoContainer>(StringComparer.OrdinalIgnoreCase);
			}

			_services = services;
		}

		#endregion Constructors

		internal ServiceInfo GetServiceInfo(ServiceEngine serviceEngine, string serviceTargetName)
		{
			ServiceInfoContainer sic;
			// Keys compare case-insensitively, so 'calc' finds a type registered as 'Calc'. An
			// unknown name gives null, which ProcessLocalServiceCall turns into a
			// ServiceNotFoundException.
			if (_services.TryGetValue(serviceTargetName, out sic) == true)
			{
				return sic.GetServiceInfo(serviceEngine);
			}
			return null;
		}

		public void RegisterServiceTypes(Type[] serviceTypes)
		{
			//New updated copy on write strategy... keep read locks minimal (snapshot isolation)
			lock (_servicesSetLock)
			{
				Dictionary<string, ServiceInfoContainer> oldServices = _services;
				Dictionary<string, ServiceInfoContainer> newServices = new Dictionary<string, ServiceInfoContainer>(oldServices, StringComparer.OrdinalIgnoreCase);
				// A conflicting name throws out of here and leaves _services untouched, since only
				// the copy was changed.
				RegisterServiceTypes(newServices, serviceTypes);

				//Only change if it made it bigger
				if (newServices.Count != oldServices.Count)
				{
					System.Threading.Interlocked.Exchange<Dictionary<string, ServiceInfoContainer>>(ref _services, newServices);
				}
			}
		}

		private void RegisterServiceTypes(Dictionary<string, ServiceInfoContainer> newServices, Type[] serviceTypes)
		{
			foreach (Type st in serviceTypes)
			{
				ServiceInfoContainer sic = new ServiceInfoContainer(st);
				// Each type is always registered under its FullName, and also under its target
				// name when one is found.
				this.AddServiceTarget(newServices, sic, st.FullName);
				string stName = ServiceTargetAttribute.GetServiceTargetName(st);
				if (string.IsNullOrEmpty(stName) == false)
				{
					this.AddServiceTarget(newServices, sic, stName);
				}
			}
		}

		private void AddServiceTarget(Dictionary<string, ServiceInfoContainer> services, ServiceInfoContainer container, string serviceTargetName)
		{
			ServiceInfoContainer existing;
			if (services.TryGetValue(serviceTargetName, out existing) == true)
			{
				// Registering the same type under a name again does nothing; only a different type
				// under a taken name throws.
				if (existing.ServiceType != container.ServiceType)
				{
					throw new ApplicationException(string.Format("A service target has already been registered for '{0}'.", serviceTargetName));
				}
			}
			else
			{
				services.Add(serviceTargetName, container);
			}
		}
	}

	[AttributeUsage(AttributeTargets.Class | AttributeTargets.Interface, AllowMultiple = false, Inherited = true)]
	public class ServiceTargetAttribute : Attribute
	{
		private string _serviceTargetName;

		internal static string GetServiceTargetName(Type serviceType)
		{
			// Attributes on the type and its base classes are checked first. Attributes on
			// interfaces are not inherited, hence the interface loop below.
			object[] attributes = serviceType.GetCustomAttributes(typeof(ServiceTargetAttribute), true);
			if ((attributes != null) && (attributes.Length > 0))
			{
				return ((ServiceTargetAttribute)attributes[0]).ServiceTargetName;
			}
			if (serviceType.IsInterface == false)
			{
				// For a class without the attribute, the first interface that GetInterfaces lists
				// with a non-empty name wins, and that method gives no fixed order. Interfaces do
				// not search their base interfaces.
				foreach (Type i in serviceType.GetInterfaces())
				{
					string ifacestname = ServiceTargetAttribute.GetServiceTargetName(i);
					if (string.IsNullOrEmpty(ifacestname) == false)
					{
						return ifacestname;
					}
				}
			}
			// Null means the type is reachable only by its full name.
			return null;
		}

		#region Constructors

		public ServiceTargetAttribute(string serviceTargetName)
		{
			_serviceTargetName = serviceTargetName;
		}

		#endregion Constructors

		public string ServiceTargetName
		{
			get
			{
				return _serviceTargetName;
			}
		}
	}
}
