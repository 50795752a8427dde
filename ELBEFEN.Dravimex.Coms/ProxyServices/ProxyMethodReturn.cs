/*
 * Carries the outcome of a service method back to the caller, either a return value or an
 * exception. It serializes as a version, a one-byte kind tag and the payload. Exceptions that
 * implement ISerializableEx travel as themselves. Any other exception is reduced to its message
 * and full ToString text and rebuilt remotely as a ServiceInvocationException, so its original
 * type is lost. Reading ReturnValue rethrows a carried exception, so the caller gets the remote
 * failure as if it were raised locally.
 */
using System;
using System.Runtime.Remoting.Messaging;
using ELBEFEN.Dravimex.Coms.Serialization;

namespace ELBEFEN.Dravimex.Coms.ProxyServices
{
	public class ProxyMethodReturn : ISerializableEx
	{
		public const int CurrentVersion = 0x01;

		private enum ReturnValueTypes : byte
		{
			Value = 0x01,
			SerializableException = 0x02,
			OtherException = 0x03,
		}


		private int _version;
		private object _returnValue;
		private Exception _returnException;


		#region Constructor Methods

		internal ProxyMethodReturn(object value)
		{
			InitClass();
			_returnValue = value;
		}

		/// <summary>
		/// A null exception here makes IsExceptionReturn false, so the result reads as a null
		/// value.
		/// </summary>
		internal ProxyMethodReturn(Exception ex)
		{
			InitClass();
			_returnException = ex;
		}

		internal ProxyMethodReturn(ServiceMethodInfo.MethodCallState callState)
		{
			InitClass();
			if (callState.IsExceptionReturn)
			{
				_returnException = callState.ReturnException;
				return;
			}
			_returnValue = callState.ReturnValue;
		}

		private void InitClass()
		{
			_version = CurrentVersion;
		}

		#endregion Constructor Methods


		protected virtual void OnSerialize(SerializationWriter writer, object state)
		{
			writer.WritePositiveInteger(_version);
			if (!IsExceptionReturn)
			{
				writer.WriteByte((byte)ReturnValueTypes.Value);
				writer.WriteObject(_returnValue);
				return;
			}
			if (_returnException is ISerializableEx)
			{
				writer.WriteByte((byte)ReturnValueTypes.SerializableException);
				writer.WriteSerializableAbstractObject((ISerializableEx)_returnException);
				return;
			}
			writer.WriteByte((byte)ReturnValueTypes.OtherException);
			writer.WriteString(_returnException.Message);
			writer.WriteString(_returnException.ToString());
		}
		protected virtual void OnDeserialize(SerializationReader reader, object state)
		{
			_version = reader.ReadPositiveInteger();
			ReturnValueTypes valueType = (ReturnValueTypes)reader.ReadByte();
			// A tag outside the three known kinds matches no case and leaves both fields null,
			// which reads as a null return value.
			switch (valueType)
			{
				case ReturnValueTypes.Value:
					_returnValue = reader.ReadObject();
					return;
				case ReturnValueTypes.SerializableException:
					_returnException = reader.ReadSerializableAbstractObject<Exception>();
					return;
				case ReturnValueTypes.OtherException:
					_returnException = new ServiceInvocationException(reader.ReadString(), reader.ReadString());
					return;
			}
		}


		#region ISerializableEx Members

		void ISerializableEx.Serialize(SerializationWriter writer, object state)
		{
			OnSerialize(writer, state);
		}

		void ISerializableEx.Deserialize(SerializationReader reader, object state)
		{
			OnDeserialize(reader, state);
		}

		#endregion


		#region Properties

		/// <summary>
		/// DebuggerHidden keeps the debugger from stopping inside this getter when it rethrows the
		/// carried exception.
		/// </summary>
		[System.Diagnostics.DebuggerHidden]
		public object ReturnValue
		{
			get
			{
				if (IsExceptionReturn == true)
				{
					throw _returnException;
				}
				return _returnValue;
			}
		}

		public bool IsExceptionReturn
		{
			get
			{
				return _returnException != null;
			}
		}

		public Exception ReturnException
		{
			get
			{
				return _returnException;
			}
		}

		#endregion Properties
	}
}
