using System;
using ELBEFEN.Dravimex.Coms;
using ELBEFEN.Dravimex.Coms.Net;
using ELBEFEN.Dravimex.Coms.ProxyServices;
using ELBEFEN.Dravimex.Coms.Transmission;
using Xunit;

namespace Security.Tests.Coms
{
    public class NetRemoteCallTests
    {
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

                byte[] data = new byte[300 * 1024];
                new Random(5).NextBytes(data);
                byte[] reversed = echo.Reverse(data);
                Array.Reverse(reversed);
                Assert.Equal(data, reversed);

                NetItem item = echo.Rename(new NetItem { Name = "old", Count = 41 }, "new");
                Assert.Equal("new", item.Name);
                Assert.Equal(42, item.Count);

                Assert.Equal(compressed, client.Compressed);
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

                Exception ex = Record.Exception(() => echo.Fail("no paper in tray 2"));

                Assert.NotNull(ex);
                Assert.Equal("no paper in tray 2", ex.Message);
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
                IEchoService echo = Service.CreateProxy<IEchoService>("No.Such.Service", client);

                Exception ex = Record.Exception(() => echo.Join("", new string[0]));

                Assert.IsType<ServiceNotFoundException>(ex);
            }
        }

        [Fact]
        public void Ping_Succeeds_AndServerStopIsSeenAsDisconnect()
        {
            int port;
            EnhancedRadixConnectionSocketServer server = NetTestHost.StartServer(out port);
            using (NetTestClient client = new NetTestClient("tcp://127.0.0.1:" + port))
            {
                bool disconnected = false;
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
        public void ProxyWithoutConnection_RunsOnLocalConnection()
        {
            RadixConnection.LocalConnection.ServiceRegistry.RegisterServiceTypes(new[] { typeof(EchoService) });
            IEchoService echo = Service.CreateProxy<IEchoService>();

            Assert.Equal("1+2", echo.Join("+", new[] { "1", "2" }));
            Assert.Equal("boom", Record.Exception(() => echo.Fail("boom")).Message);
        }
    }
}
