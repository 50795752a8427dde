/*
 * The overrides describe a link that never drops: a fixed connect time, the current time for last
 * send and receive, pings that always succeed and empty connect and disconnect steps.
 * ProcessProxyInvoke runs each proxy call directly through ServiceEngine against the ServiceInfo
 * found for it. It turns either the return value or any exception into a remoting ReturnMessage
 * for the proxy.
 */
using System;
using System.Runtime.Remoting.Messaging;
using ELBEFEN.Dravimex.Coms.ProxyServices;
using ELBEFEN.Dravimex.Coms.Transmission;

namespace ELBEFEN.Dravimex.Coms
{
    /// <summary>
    /// The in-process connection (RadixConnection.LocalConnection): always connected, its proxy
    /// calls run on the services of its own registry. Its RemoteClientInfo describes this
    /// machine, which is what client connections send to their hosts.
    /// </summary>
    public class LocalRadixConnection : RadixConnection
    {
        /// <summary>
        /// Taken once at construction, in UTC, and reported unchanged as ConnectedTime.
        /// </summary>
        private readonly DateTime _connectedTime = DateTime.UtcNow;

        public LocalRadixConnection()
            : base(true)
        {
        }

        public override bool IsConnected
        {
            get { return true; }
        }

        public override DateTime ConnectedTime
        {
            get { return _connectedTime; }
        }

        public override DateTime LastSendTime
        {
            // Last send and receive always report the current time, so this connection never looks
            // idle.
            get { return DateTime.UtcNow; }
        }

        public override DateTime LastReceiveTime
        {
            get { return DateTime.UtcNow; }
        }

        public override ClientInfo RemoteClientInfo
        {
            // Each read builds a new ClientInfo.
            get { return new ClientInfo(); }
        }

        protected override PingResult PerformPing(TimeSpan timeout)
        {
            return PingResult.Success;
        }

        protected override bool InternalPingTimer
        {
            get { return false; }
        }

        protected override void OnConnect(ConnectionContext connectionContext)
        {
        }

        protected override void PerformDisconnect()
        {
        }

        protected override void CancelConnection(ConnectionContext connectionContext)
        {
        }

        protected override IMessage ProcessProxyInvoke(ServiceProxy serviceProxy, ProxyMethodCall methodCall, IMethodCallMessage proxyMessage)
        {
            try
            {
                ServiceInfo serviceInfo = FindServiceInfoForRemoteCall(methodCall);
                // The throw lands in the catch below, so the caller gets ServiceNotFoundException
                // through the return message.
                if (serviceInfo == null)
                    throw new ServiceNotFoundException(methodCall.ServiceTargetName);
                ProxyMethodReturn methodReturn = ServiceEngine.ProcessLocalServiceCall(this, methodCall, serviceInfo, null);
                // An exception return is passed through GetException before being handed back,
                // while a normal return keeps the caller's call context and has no out arguments.
                if (methodReturn.IsExceptionReturn)
                    return new ReturnMessage(GetException(methodReturn.ReturnException), proxyMessage);
                return new ReturnMessage(methodReturn.ReturnValue, null, 0, proxyMessage.LogicalCallContext, proxyMessage);
            }
            catch (Exception ex)
            {
                // Every failure, the lookup included, becomes an exception return message and
                // never escapes this method.
                return new ReturnMessage(GetException(ex), proxyMessage);
            }
        }
    }
}
