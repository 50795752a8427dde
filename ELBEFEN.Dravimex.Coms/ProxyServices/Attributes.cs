using System;

namespace ELBEFEN.Dravimex.Coms.ProxyServices
{
	/// <summary>
	/// Super class that indicates this attribute applies to service methods (for feature enhancements).
	/// </summary>
	[AttributeUsage(AttributeTargets.Method, AllowMultiple = false, Inherited = true)]
	public abstract class ServiceMethodAttribute : Attribute
	{
		public ServiceMethodAttribute()
		{
		}
	}

	/// <summary>
	/// Base Attribute class that defines interception code.  This can be used on methods directly for AOP
	/// style enhancements to the services provided.
	/// </summary>
	public abstract class ServiceMethodInterceptionAttribute : ServiceMethodAttribute
	{
		/// <summary>
		/// Method to execute before the component method is invoked.  The perform code here may also
		/// bypass the execution of the actual method in the component.
		/// </summary>
		/// <param name="state">Current state information about the method call being made.</param>
		public abstract void MethodCallPreprocess(ServiceMethodInfo.MethodCallState state);
		/// <summary>
		/// Method to execute after the component's method completed.  The perform code here may modify
		/// the return value             
		/// </summary>
		/// <param name="state">Current state information about the method call being made.</param>
		public abstract void MethodCallPostprocess(ServiceMethodInfo.MethodCallState state);
		/// <summary>
		/// Executed when an exception occurs as a result of the attribute pre/post method being executed or
		/// an exception occurred in the invoked method in the component.
		/// </summary>
		/// <param name="state">Current state information about the method call being made.</param>
		/// <param name="ex">The exception being raised.</param>
		public abstract void MethodCallCatch(ServiceMethodInfo.MethodCallState state, Exception ex);
		/// <summary>
		/// Executed at the end of the processing of the method call.
		/// </summary>
		/// <param name="state">Current state information about the method call being made.</param>
		public abstract void MethodCallFinally(ServiceMethodInfo.MethodCallState state);

		/// <summary>
		/// Specifies order that the interceptions will be called (when multiple exist for the same attribute).
		/// The default ordering is at 0, so value less than 0 will be executed before the default and value greater
		/// than 0 will be executed after the default.
		/// </summary>
		public virtual int InterceptionOrder
		{
			get
			{
				return 0;
			}
		}
	}

	/// <summary>
	/// Caches the service method result based on the parameters sent in.  Subsequent method calls that
	/// are identical will be retrieved from cache w/out actually invoking the method.  Cache is per method signature
	/// and holds the last call's parameters and result.
	/// </summary>
	public class CacheAttribute : ServiceMethodInterceptionAttribute
	{
		const int DefaultInterceptionOrderValue = -100000;
		public const int DefaultInterceptionOrder = DefaultInterceptionOrderValue;

		/// <summary>
		/// Specifies that the caching should occur first (so other 
		/// interceptions are not called instead).
		/// </summary>
		public override int InterceptionOrder
		{
			get
			{
				return DefaultInterceptionOrderValue;
			}
		}

		public override void MethodCallPreprocess(ServiceMethodInfo.MethodCallState state)
		{
			lock (state.Method)
			{
				if (state.Method.IsValueCached == true && IsSameArguments(state.Method.CachedArguments, state.MethodCall.GetArguments()))
				{
					state.ReturnValue = state.Method.CachedValue;
					state.ContinueProcessing = false;
				}
			}
		}

		private static bool IsSameArguments(object[] cached, object[] arguments)
		{
			if (cached.Length != arguments.Length)
				return false;
			for (int i = 0; i < cached.Length; i++)
			{
				if (!object.Equals(cached[i], arguments[i]))
					return false;
			}
			return true;
		}

		public override void MethodCallCatch(ServiceMethodInfo.MethodCallState state, Exception ex)
		{
		}

		public override void MethodCallFinally(ServiceMethodInfo.MethodCallState state)
		{
		}

		public override void MethodCallPostprocess(ServiceMethodInfo.MethodCallState state)
		{
			lock (state.Method)
			{
				if (state.ContinueProcessing)
				{
					state.Method.CachedValue = state.ReturnValue;
					state.Method.CachedArguments = state.MethodCall.GetArguments();
					state.Method.IsValueCached = true;
				}
			}
		}
	}
}
