/*
 * Checks that PersistentConnectionProvider notices a lost server and connects again on its own
 * once a server is reachable. Host tells the provider whether to keep going, builds each
 * connection from the current Url and connects it with the provider's disconnect callback
 * attached. The test counts ConnectionStateChanged events with a semaphore and waits for one per
 * step: connected, dropped, reconnected.
 */
using System;
using System.Threading;
using ELBEFEN.Dravimex.Coms.Net;
using ELBEFEN.Dravimex.Coms.ProxyServices;
using Xunit;

namespace Security.Tests.Coms
{
    public class PersistentConnectionTests
    {
        private class Host : IPersistentConnectionHost<SocketRadixConnection>
        {
            /// <summary>
            /// Marked volatile because the test thread changes these while the provider reads them
            /// during its background attempts.
            /// </summary>
            public volatile string Url;
            public volatile bool Active = true;

            public bool IsActive(PersistentConnectionProvider<SocketRadixConnection> provider) { return Active; }
            public bool IsPersistent(PersistentConnectionProvider<SocketRadixConnection> provider) { return true; }

            public SocketRadixConnection CreateConnection(PersistentConnectionProvider<SocketRadixConnection> provider, bool isBackgroundRequest)
            {
                // Reads Url at each attempt, so changing it steers the next reconnection to the
                // new port. AutoReconnect is off, so only the provider reconnects.
                return new SocketRadixConnection("PersistentConnectionTests", Url) { AutoReconnect = false };
            }

            public void OpenConnection(PersistentConnectionProvider<SocketRadixConnection> provider, SocketRadixConnection connection, EventHandler disconnectedCallback)
            {
                // The callback is attached before Connect, so the provider is told when this
                // connection drops.
                connection.Disconnected += disconnectedCallback;
                connection.Connect();
            }
        }

        [Fact]
        public void ReconnectsInTheBackgroundAfterTheServerComesBack()
        {
            int port;
            var server = NetTestHost.StartServer(out port);
            var host = new Host { Url = "tcp://127.0.0.1:" + port };
            var provider = new PersistentConnectionProvider<SocketRadixConnection>(host);
            var stateChanges = new SemaphoreSlim(0);
            provider.ConnectionStateChanged += (s, e) => stateChanges.Release();
            try
            {
                SocketRadixConnection first;
                using (server)
                {
                    first = provider.GetConnection();
                    Assert.NotNull(first);
                    Assert.Equal("a", Service.CreateProxy<IEchoService>(first).Join(" ", new[] { "a" }));
                    // The first release is the change to connected.
                    Assert.True(stateChanges.Wait(10000));
                }

                // The server is gone: the provider drops the connection and keeps trying.
                Assert.True(stateChanges.Wait(10000), "the drop was not noticed");
                Assert.False(first.IsConnected);
                // While disconnected, GetConnection returns null.
                Assert.Null(provider.GetConnection());

                // Linux holds the old port in TIME_WAIT after the server closed its connections,
                // and the server binds exclusively: it comes back on another port, which the
                // host names from now on.
                server = NetTestHost.StartServer(out port);
                host.Url = "tcp://127.0.0.1:" + port;
                using (server)
                {
                    // The next attempt comes after the 20 s reattempt pause.
                    Assert.True(stateChanges.Wait(40000), "no reconnection");
                    var second = provider.GetConnection();
                    Assert.NotSame(first, second);
                    Assert.True(second.IsConnected);
                    Assert.Equal("b", Service.CreateProxy<IEchoService>(second).Join(" ", new[] { "b" }));
                    // Marked inactive before the reset and again in finally, so IsActive answers
                    // false from here on.
                    host.Active = false;
                    provider.ResetConnection();
                }
            }
            finally
            {
                host.Active = false;
            }
        }
    }
}
