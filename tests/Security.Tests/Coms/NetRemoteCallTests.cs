/*
 * End-to-end tests of remote calls over loopback TCP. Each test starts a server with NetTestHost,
 * connects a NetTestClient and calls EchoService through a proxy built from IEchoService. They
 * cover argument and result transfer with and without compression, service exceptions, unknown
 * services, ping and server shutdown, and the handshake timeout of a raw socket server. Two tests
 * use proxies that run on the in-process local connection, where SquareService and its static call
 * counter back the test of cached results.
 */
using System;
using System.Net;
using System.Net.Sockets;
using ELBEFEN.Dravimex.Coms;
using ELBEFEN.Dravimex.Coms.Net;
using ELBEFEN.Dravimex.Coms.ProxyServices;
using ELBEFEN.Dravimex.Coms.Transmission;
using Xunit;

namespace Security.Tests.Coms
{
    [ServiceTarget("Security.Tests.Square")]
    public interface ISquareService
    {
        int Square(int value);
    }

    public class SquareService : Service, ISquareService
    {
        /// <summary>
        /// Counts real executions across the whole process; the cache test expects exactly 2, which
        /// holds only if nothing else calls Square first.
        /// </summary>
        public static int Calls;

        [Cache]
        public int Square(int value)
        {
            Calls++;
            return value * value;
        }
    }

    public class NetRemoteCallTests
    {
        // A plain socket server that reads the connection type byte first, with a short handshake timeout.
        private class TypedSocketServer : SocketServer<SocketRadixConnection>
        {
            public TypedSocketServer(int port) : base(new IPEndPoint(IPAddress.Loopback, port))
            {
                ReadConnectionType = true;
                // The one-second timeout lets the silent-client test below see the close long
                // before its own 10-second receive limit.
                ConnectionTimeout = TimeSpan.FromSeconds(1);
            }

            /// <summary>
            /// The connectionType byte is ignored here, and each connection becomes a
            /// SocketRadixConnection bound to this server.
            /// </summary>
            protected override SocketRadixConnection CreateServerConnection(ISocketStream socketStream, byte connectionType)
            {
                return new SocketRadixConnection(socketStream, this);
            }
        }

        /// <summary>
        /// With an empty query the client's default applies, and NetTestClient makes that default
        /// compressed; compression=off turns it off. The server's connection must agree in both
        /// cases.
        /// </summary>
        [Theory]
        [InlineData("", true)]
        [InlineData("?compression=off", false)]
        public void RemoteCall_CarriesStringsArraysBytesAndObjects(string query, bool compressed)
        {
            int port;
            using (EnhancedRadixConnectionSocketServer server = NetTestHost.StartServer(out port))
            using (NetTestClient client = new NetTestClient("tcp://127.0.0.1:" + port + "/" + query))
            {
                client.Connect();
                IEchoService echo = Service.CreateProxy<IEchoService>(client);

                Assert.Equal("a-b-c", echo.Join("-", new[] { "a", "b", "c" }));

                // 300 KiB of bytes from a fixed seed; reversing the reply again locally must give
                // the original back.
                byte[] data = new byte[300 * 1024];
                new Random(5).NextBytes(data);
                byte[] reversed = echo.Reverse(data);
                Array.Reverse(reversed);
                Assert.Equal(data, reversed);

                NetItem item = echo.Rename(new NetItem { Name = "old", Count = 41 }, "new");
                Assert.Equal("new", item.Name);
                // 41 becomes 42 because EchoService.Rename adds one to Count.
                Assert.Equal(42, item.Count);

                Assert.Equal(compressed, client.Compressed);
                // The server's connection list is polled with WaitFor rather than read once.
                Assert.True(NetTestHost.WaitFor(() => server.ConnectionCount == 1));
                Assert.Equal(compressed, server.Connections[0].Compressed);
            }
        }

        [Fact]
        public void ServiceException_ReachesCallerWithItsMessage_AndConnectionStaysUsable()
        {
            int port;
            using (EnhancedRadixConnectionSocketServer server = NetTestHost.StartServer(out port))
            using (NetTestClient client = new NetTestClient("tcp://127.0.0.1:" + port))
            {
                client.Connect();
                IEchoService echo = Service.CreateProxy<IEchoService>(client);

                // EchoService.Fail throws InvalidOperationException on the server; only the
                // message is checked here, not the type of exception the caller gets.
                Exception ex = Record.Exception(() => echo.Fail("no paper in tray 2"));

                Assert.NotNull(ex);
                Assert.Equal("no paper in tray 2", ex.Message);
                // A normal call after the failure shows the connection survived it.
                Assert.Equal("x", echo.Join("", new[] { "x" }));
            }
        }

        [Fact]
        public void UnknownService_IsReportedToCaller()
        {
            int port;
            using (EnhancedRadixConnectionSocketServer server = NetTestHost.StartServer(out port))
            using (NetTestClient client = new NetTestClient("tcp://127.0.0.1:" + port))
            {
                client.Connect();
                // The explicit name replaces the proxy's target with a service the server never
                // registered.
                IEchoService echo = Service.CreateProxy<IEchoService>("No.Such.Service", client);

                Exception ex = Record.Exception(() => echo.Join("", new string[0]));

                Assert.IsType<ServiceNotFoundException>(ex);
            }
        }

        [Fact]
        public void Ping_Succeeds_AndServerStopIsSeenAsDisconnect()
        {
            int port;
            // Not in a using block, because the test disposes it midway to cut the connection.
            EnhancedRadixConnectionSocketServer server = NetTestHost.StartServer(out port);
            using (NetTestClient client = new NetTestClient("tcp://127.0.0.1:" + port))
            {
                bool disconnected = false;
                // NetTestClient has AutoReconnect off, so after the drop the client stays
                // disconnected and the later call fails with NotConnectedException.
                client.Disconnected += delegate { disconnected = true; };
                client.Connect();

                Assert.Equal(PingResult.Success, client.Ping(TimeSpan.FromSeconds(10)));

                server.Dispose();

                Assert.True(NetTestHost.WaitFor(() => disconnected));
                Assert.False(client.IsConnected);
                Exception ex = Record.Exception(() => Service.CreateProxy<IEchoService>(client).Join("", new[] { "x" }));
                Assert.IsType<NotConnectedException>(ex);
            }
        }

        [Fact]
        public void SilentClient_IsClosedOnceTheConnectionTimeoutPasses()
        {
            int port = NetTestHost.FreePort();
            using (var server = new TypedSocketServer(port))
            using (var client = new Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp))
            {
                server.Start();
                // Receive returning 0 means the server closed the connection. Had it not, the
                // 10-second receive timeout would make Receive throw and fail the test.
                client.ReceiveTimeout = 10000;
                client.Connect(new IPEndPoint(IPAddress.Loopback, port));

                Assert.Equal(0, client.Receive(new byte[1]));
            }
        }

        // A cached method answers a repeated call from its cache, and a call with other arguments with its own result.
        [Fact]
        public void CachedMethod_AnswersEachArgumentWithItsOwnResult()
        {
            // Registration is on the process-wide local connection, and the proxy is built without
            // a connection, so calls run in process.
            RadixConnection.LocalConnection.ServiceRegistry.RegisterServiceTypes(new[] { typeof(SquareService) });
            ISquareService square = Service.CreateProxy<ISquareService>();

            Assert.Equal(9, square.Square(3));
            Assert.Equal(9, square.Square(3));
            Assert.Equal(16, square.Square(4));
            // Three calls but two executions: the repeated Square(3) came from the cache, while
            // Square(4) did not.
            Assert.Equal(2, SquareService.Calls);
        }

        [Fact]
        public void ProxyWithoutConnection_RunsOnLocalConnection()
        {
            RadixConnection.LocalConnection.ServiceRegistry.RegisterServiceTypes(new[] { typeof(EchoService) });
            IEchoService echo = Service.CreateProxy<IEchoService>();

            Assert.Equal("1+2", echo.Join("+", new[] { "1", "2" }));
            // The exception thrown inside the local call surfaces with its message unchanged.
            Assert.Equal("boom", Record.Exception(() => echo.Fail("boom")).Message);
        }
    }
}
