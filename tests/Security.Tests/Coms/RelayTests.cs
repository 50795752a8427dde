/*
 * Checks three kinds of relay over loopback TCP: a raw byte relay between a listening socket and a
 * backend socket, a connection relay server in front of the test host's server, and a radix relay
 * that picks its target from the connection type number or descriptor a client sends. Receive
 * reads until exactly the asked length has arrived and fails if the peer closes first. CallThrough
 * connects a radix connection, makes one echo call through a service proxy, and disposes the
 * connection whether or not the call succeeds. Each test stops its listeners and servers in
 * finally or using blocks so the ports are released for the next test.
 */
using System;
using System.Net;
using System.Net.Sockets;
using System.Text;
using ELBEFEN.Dravimex.Coms;
using ELBEFEN.Dravimex.Coms.Net;
using ELBEFEN.Dravimex.Coms.Net.Relay;
using ELBEFEN.Dravimex.Coms.ProxyServices;
using Xunit;

namespace Security.Tests.Coms
{
    public class RelayTests
    {
        // A radix server that reads the connection type byte (or 255 and a descriptor) as a relay
        // sends it on.
        private class TypedServer : EnhancedRadixConnectionSocketServer
        {
            public TypedServer(int port) : base(new IPEndPoint(IPAddress.Loopback, port))
            {
                // Turned on in the constructor so the server expects connection type data ahead of
                // the protocol stream, matching what the radix relay forwards.
                ReadConnectionType = true;
            }

            protected override SocketRadixConnection CreateServerConnection(ISocketStream socketStream, ConnectionTypeDescriptor connectionDescriptor)
            {
                // The descriptor is ignored; every accepted stream becomes a plain radix
                // connection served by this server.
                return new SocketRadixConnection(socketStream, this);
            }
        }

        /// <summary>
        /// Socket.Receive may return fewer bytes than asked, so the loop keeps reading into the
        /// rest of the buffer; a return of 0 means the peer closed and fails the assertion.
        /// </summary>
        private static string Receive(Socket socket, int length)
        {
            var buffer = new byte[length];
            int read = 0;
            while (read < length)
            {
                int n = socket.Receive(buffer, read, length - read, SocketFlags.None);
                Assert.True(n > 0, "the relay closed early");
                read += n;
            }
            return Encoding.ASCII.GetString(buffer);
        }

        private static string CallThrough(RadixConnection connection)
        {
            try
            {
                connection.Connect();
                // The echo service joins the two words with a space, so a call that made it
                // through returns "through relay".
                return Service.CreateProxy<IEchoService>(connection).Join(" ", new[] { "through", "relay" });
            }
            finally
            {
                // Disposed in finally so a refused connection, as in the routing test, still
                // releases its socket.
                connection.Dispose();
            }
        }

        [Fact]
        public void BytesPassBothWaysAndAClosedEndClosesTheOther()
        {
            // Port 0 lets the system pick a free port; the relay later reads the actual port from
            // LocalEndpoint.
            var backend = new TcpListener(IPAddress.Loopback, 0);
            backend.Start();
            var relayEndPoint = new IPEndPoint(IPAddress.Loopback, NetTestHost.FreePort());
            // The listening relay accepts clients at relayEndPoint and opens a matching connection
            // to the backend for each one.
            var relay = new SocketListenerRelayProvider(relayEndPoint, new SocketRelayProvider((IPEndPoint) backend.LocalEndpoint, false));
            RelayHub hub = null;
            var started = new System.Threading.ManualResetEventSlim();
            // The hub is only known once this event fires, so the test waits on the event before
            // reading hub.
            relay.RelayHubStarted += (s, e) => { hub = e.RelayHub; started.Set(); };
            try
            {
                using (var client = new Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp))
                {
                    // Ten-second timeouts make a stalled relay fail the test instead of hanging
                    // it.
                    client.ReceiveTimeout = 10000;
                    client.Connect(relayEndPoint);
                    // Sent before the backend accepts; the bytes wait in the socket buffers until
                    // the relay has its backend connection.
                    client.Send(Encoding.ASCII.GetBytes("ping"));
                    using (var server = backend.AcceptSocket())
                    {
                        server.ReceiveTimeout = 10000;
                        Assert.Equal("ping", Receive(server, 4));
                        server.Send(Encoding.ASCII.GetBytes("pong"));
                        Assert.Equal("pong", Receive(client, 4));
                        Assert.True(started.Wait(10000));
                        Assert.True(hub.IsActive);
                    }
                    // The backend's end is closed: the relay closes the client's end too.
                    Assert.Equal(0, client.Receive(new byte[1]));
                    Assert.False(hub.IsActive);
                }
            }
            finally
            {
                // Closed in finally so the relay's port is freed even when an assertion fails.
                relay.Close();
                backend.Stop();
            }
        }

        [Fact]
        public void RemoteCallPassesThroughARelayServer()
        {
            // serverPort is filled by StartServer; relayPort is a separate free port.
            int serverPort, relayPort = NetTestHost.FreePort();
            using (NetTestHost.StartServer(out serverPort))
            using (var relay = new SocketConnectionRelayServer(new IPEndPoint(IPAddress.Loopback, relayPort)))
            {
                // Set before Start, so every accepted connection is forwarded to the test host's
                // server.
                relay.RelayEndPoint = new SocketConnectionRelayServer.HostEndPoint("127.0.0.1", serverPort);
                relay.Start();

                // The client only knows the relay's port; the echo answer proves the call reached
                // the server behind it.
                Assert.Equal("through relay", CallThrough(new SocketRadixConnection("RelayTests", "tcp://127.0.0.1:" + relayPort)));
            }
        }

        [Fact]
        public void RadixRelayRoutesByConnectionTypeAndDescriptorAndRefusesUnknownOnes()
        {
            int serverPort = NetTestHost.FreePort(), relayPort = NetTestHost.FreePort();
            var descriptor = new ConnectionTypeDescriptor("RelayTests", Guid.NewGuid());
            using (var server = new TypedServer(serverPort))
            using (var relay = new SocketRadixConnectionRelayServer(new IPEndPoint(IPAddress.Loopback, relayPort)))
            {
                // EchoService is registered so the calls routed here have a service to answer
                // them.
                server.ServiceRegistry.RegisterServiceTypes(new[] { typeof(EchoService) });
                server.Start();
                var table = new SocketRadixConnectionRelayServer.RelayTableDictionary();
                var target = new SocketRadixConnectionRelayServer.HostEndPoint("127.0.0.1", serverPort);
                // Type number 7 and the descriptor's ConnectionID both route to the same server; 8
                // is left out on purpose.
                table.SetRelay(7, target);
                table.SetRelay(descriptor.ConnectionID, target);
                relay.RelayTable = table;
                // The table in use is locked against edits.
                Assert.Throws<InvalidOperationException>(() => table.SetRelay(8, target));
                relay.Start();

                string url = "tcp://127.0.0.1:" + relayPort;
                // Routed by the numeric connection type 7.
                Assert.Equal("through relay", CallThrough(new SocketRadixConnection("RelayTests", url, 7)));
                // Routed by the descriptor, which the relay looks up by its ConnectionID.
                Assert.Equal("through relay", CallThrough(new SocketRadixConnection(descriptor, url)));
                var unknown = new SocketRadixConnection("RelayTests", url, 8);
                // Type 8 has no entry in the table, so the relay refuses it and the connection
                // fails.
                Assert.Throws<RadixConnection.ConnectionFailedException>(() => CallThrough(unknown));
            }
        }
    }
}
