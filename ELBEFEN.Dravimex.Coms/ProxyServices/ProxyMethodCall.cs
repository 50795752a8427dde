/*
 * Describes one remote method call: the target service name, the method name, an optional
 * interface type and the argument values, built from a remoting call message on the sending side.
 * On the wire a header of version, target name, method name and interface type is followed by an
 * argument count and then each argument. On the receiving side ReadHeader parses only the header
 * and keeps the reader, so the arguments are read lazily the first time GetArguments is called.
 * The full ISerializableEx path reads both parts at once.
 */
using System;
using System.Runtime.Remoting.Messaging;
using ELBEFEN.Dravimex.Coms.Serialization;

namespace ELBEFEN.Dravimex.Coms.ProxyServices
{
	public class ProxyMethodCall : ISerializableEx
	{
		public const int CurrentVersion = 0x01;

		private int _version;
		private string _serviceTargetName;
		private Type _interfaceImplementation;
		private string _methodName;
		private object[] _arguments;

		/// <summary>
		/// True between a header-only read and the first GetArguments call, while _argDeserReader
		/// is the reader positioned at the arguments.
		/// </summary>
		private bool _argumentsNeedDeserialize;
		private SerializationReader _argDeserReader;

		#region Constructor Methods

		internal static ProxyMethodCall ReadHeader(SerializationReader reader)
		{
			ProxyMethodCall methodCall = reader.StartDeserialization<ProxyMethodCall>();
			methodCall.OnDeserializeHeader(reader, null);
			return methodCall;
		}

		internal ProxyMethodCall(ServiceProxy proxy, IMethodCallMessage msg)
		{
			InitClass();
			InitFromMessage(msg);
			_serviceTargetName = proxy.ServiceTargetName;
			_interfaceImplementation = proxy.InterfaceImplementation;
		}

		private void InitClass()
		{
			_version = CurrentVersion;
		}

		private void InitFromMessage(IMethodCallMessage msg)
		{
			_arguments = msg.Args;
			_methodName = msg.MethodName;
		}

		#endregion Constructor Methods

		protected virtual void OnSerializeHeader(SerializationWriter writer, object state)
		{
			writer.WritePositiveInteger(_version);
			writer.WriteString(_serviceTargetName);
			writer.WriteString(_methodName);
			writer.WriteSystemType(_interfaceImplementation);
		}

		protected virtual void OnSerializeArguments(SerializationWriter writer, object state)
		{
			// A null argument array is written as a count of zero and comes back as an empty
			// array, not null.
			int argumentsLength = (_arguments == null) ? 0 : _arguments.Length;
			writer.WritePositiveInteger(argumentsLength);
			for (int i = 0; i < argumentsLength; ++i)
			{
				writer.WriteObject(_arguments[i]);
			}
		}
		protected virtual void OnDeserializeHeader(SerializationReader reader, object state)
		{
			_version = reader.ReadPositiveInteger();
			_serviceTargetName = reader.ReadString();
			_methodName = reader.ReadString();
			_interfaceImplementation = reader.ReadSystemType();

			// Set on every header read. Deserialize clears it straight away by reading the
			// arguments, while ReadHeader leaves it set for GetArguments.
			_argumentsNeedDeserialize = true;
			_argDeserReader = reader;
		}

		protected virtual void OnDeserializeArguments(SerializationReader reader, object state)
		{
			_argumentsNeedDeserialize = false;
			_argDeserReader = null;

			int argumentsLength = reader.ReadPositiveInteger();
			_arguments = new object[argumentsLength];
			for (int i = 0; i < argumentsLength; ++i)
			{
				_arguments[i] = reader.ReadObject();
			}
		}

		#region ISerializableEx Members

		void ISerializableEx.Serialize(SerializationWriter writer, object state)
		{
			OnSerializeHeader(writer, state);
			OnSerializeArguments(writer, state);
		}

		void ISerializableEx.Deserialize(SerializationReader reader, object state)
		{
			OnDeserializeHeader(reader, state);
			OnDeserializeArguments(reader, state);
		}

		#endregion

		public string ServiceTargetName
		{
			get
			{
				return _serviceTargetName;
			}
		}

		public string MethodName
		{
			get
			{
				return _methodName;
			}
		}

		public Type InterfaceImplementation
		{
			get
			{
				return _interfaceImplementation;
			}
		}

		public object[] GetArguments()
		{
			// The held reader must still sit at the start of the arguments, because anything else
			// read from it first would misalign them. Later calls return the same array instance.
			if (_argumentsNeedDeserialize == true)
			{
				OnDeserializeArguments(_argDeserReader, null);
				_argumentsNeedDeserialize = false;
				_argDeserReader = null;
			}

			return _arguments;
		}


		public override string ToString()
		{
			return string.Format("{0} in {1}", _methodName, _serviceTargetName);
		}

	}
}
