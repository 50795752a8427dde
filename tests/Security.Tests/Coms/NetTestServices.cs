/*
 * Shared helpers for the network tests: the IEchoService contract with its NetItem data object and
 * EchoService implementation, a client connection class, and NetTestHost. NetTestHost picks a free
 * port, starts a server with EchoService registered and polls for conditions.
 */
using System;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using ELBEFEN.Dravimex.Coms.Net;
using ELBEFEN.Dravimex.Coms.ProxyServices;
using ELBEFEN.Dravimex.Coms.Serialization;

namespace Security.Tests.Coms
{
    // The contract, its data object and its service, the way a program and its server share them.
    [ServiceTarget("Security.Tests.Echo")]
    public interface IEchoService
    {
        string Join(string separator, string[] parts);
        byte[] Reverse(byte[] data);
        NetItem Rename(NetItem item, string name);
        void Fail(string message);
    }

    public class NetItem : ISerializableEx
    {
        public string Name;
        public int Count;

        /// <summary>
        /// Name is written before Count and read back in that order; changing one side alone would
        /// misread the item.
        /// </summary>
        void ISerializableEx.Serialize(SerializationWriter writer, object state)
        {
            writer.WriteString(Name);
            writer.WriteInteger(Count);
        }

        void ISerializableEx.Deserialize(SerializationReader reader, object state)
        {
            Name = reader.ReadString();
            Count = reader.ReadInteger();
        }
    }

    public class EchoService : Service, IEchoService
    {
        public string Join(string separator, string[] parts)
        {
            return string.Join(separator, parts);
        }

        public byte[] Reverse(byte[] data)
        {
            // Clones first, so the caller's array is not reversed in place.
            byte[] result = (byte[])data.Clone();
            Array.Reverse(result);
            return result;
        }

        public NetItem Rename(NetItem item, string name)
        {
            // Returns a new item with Count one higher, which the remote test checks as 41
            // becoming 42.
            return new NetItem { Name = name, Count = item.Count + 1 };
        }

        public void Fail(string message)
        {
            throw new InvalidOperationException(message);
        }
    }

    // A client connection as the scanning program makes one: compressed unless the URL says otherwise.
    public class NetTestClient : SocketRadixConnection
    {
        public NetTestClient(string url) : base("Security.Tests", url)
        {
            // With reconnection off, a lost connection stays lost, and the disconnect tests rely
            // on that.
            AutoReconnect = false;
        }

        protected override bool DefaultCompressed
        {
            get { return true; }
        }
    }

    internal static class NetTestHost
    {
        public static int FreePort()
        {
            // Port 0 lets the system choose a free port; the listener is stopped again at once and
            // only the number is kept.
            TcpListener listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            int port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            return port;
        }

        public static EnhancedRadixConnectionSocketServer StartServer(out int port, Action<EnhancedRadixConnectionSocketServer> configure = null)
        {
            port = FreePort();
            EnhancedRadixConnectionSocketServer server = new EnhancedRadixConnectionSocketServer(new IPEndPoint(IPAddress.Loopback, port));
            server.ServiceRegistry.RegisterServiceTypes(new[] { typeof(EchoService) });
            // configure runs before Start, so settings such as the server's key are in place for
            // the first connection.
            if (configure != null)
                configure(server);
            server.Start();
            return server;
        }

        public static bool WaitFor(Func<bool> condition)
        {
            // Polls up to 100 times at 50 ms, about five seconds in all, then checks once more and
            // returns that result.
            for (int i = 0; i < 100 && !condition(); i++)
                Thread.Sleep(50);
            return condition();
        }
    }
}
