/*
 * Tests a real-time object domain over a loopback TCP pair. A RealTimeHost holds Counter objects,
 * and a RealTimeClient on the other end first receives the whole domain state, then each later
 * change as an event. Events are turned into strings and queued in a BlockingCollection, so the
 * test thread can check them in order, waiting up to ten seconds for each.
 */
using System;
using System.Collections.Concurrent;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using ELBEFEN.Dravimex.Coms.ObjectModel.RealTimeSync;
using Xunit;

namespace Security.Tests.Coms
{
    public class RealTimeSyncTests
    {
        public class Counter : RealTimeObject
        {
            public readonly StringProperty Name = new StringProperty();
            public readonly IntegerProperty Count = new IntegerProperty();
            public readonly ObjectProperty<Counter> Link = new ObjectProperty<Counter>();

            public Counter()
            {
                // Each property is added under its own number in the constructor, so every Counter
                // has the same three.
                AddProperty(1, Name);
                AddProperty(2, Count);
                AddProperty(3, Link);
            }

            public override string ToString()
            {
                // Gives name=count, plus >linkname when linked, for example first=1>doomed; the
                // event strings are compared against this form.
                return Name.Value + "=" + Count.Value + (Link.Value == null ? "" : ">" + Link.Value.Name.Value);
            }
        }

        // A connected pair of loopback TCP streams: host end, client end.
        internal static void LoopbackPair(out NetworkStream hostEnd, out NetworkStream clientEnd)
        {
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            try
            {
                var client = new TcpClient();
                client.Connect(IPAddress.Loopback, ((IPEndPoint) listener.LocalEndpoint).Port);
                // The accepted socket is owned by its NetworkStream, and stopping the listener
                // afterwards leaves both connected ends open.
                hostEnd = new NetworkStream(listener.AcceptSocket(), true);
                clientEnd = client.GetStream();
            }
            finally
            {
                listener.Stop();
            }
        }

        private static string Take(BlockingCollection<string> events)
        {
            string e;
            Assert.True(events.TryTake(out e, TimeSpan.FromSeconds(10)), "no event from the client domain");
            return e;
        }

        [Fact]
        public void LateClientGetsStateThenChangesInOrder()
        {
            using (var host = new RealTimeHost())
            {
                var first = new Counter();
                first.Name.Value = "first";
                host.RegisterObject(first);
                // This overload creates the Counter itself and returns it, registered like first.
                var doomed = host.RegisterObject<Counter>();
                doomed.Name.Value = "doomed";
                first.Count.Value = 1;
                // The state of the first object refers to a later one.
                first.Link.Value = doomed;

                NetworkStream hostEnd, clientEnd;
                LoopbackPair(out hostEnd, out clientEnd);
                // Everything above happened before any client was attached, so the client must
                // learn it from the state snapshot.
                host.AttachCommunicator(hostEnd);

                var events = new BlockingCollection<string>();
                using (var client = new RealTimeClient(new ClientStreamCommunicator(clientEnd), TimeSpan.FromMilliseconds(50)))
                {
                    client.DomainStateReceived += (s, e) => events.Add("state " + string.Join(",",
                        e.Objects.Select(o => o.ToString())));
                    client.ObjectCreated += (s, e) => events.Add("created " + ((Counter) e.Object).Name.Value);
                    client.ObjectChanged += (s, e) => events.Add("changed " + e.Object);
                    client.ObjectDisposed += (s, e) => events.Add("disposed " + ((Counter) e.Object).Name.Value);
                    client.Start();

                    // Here the snapshot lists first before doomed, and doomed shows count 0
                    // because its Count was never set.
                    Assert.Equal("state first=1>doomed,doomed=0", Take(events));

                    // One burst: each object keeps one event, in the order the host queued them.
                    var second = new Counter();
                    second.Name.Value = "second";
                    host.RegisterObject(second);
                    first.Count.Value = 2;
                    doomed.Dispose();

                    Assert.Equal("created second", Take(events));
                    Assert.Equal("changed first=2>doomed", Take(events));
                    Assert.Equal("disposed doomed", Take(events));
                    // Only first and second remain; the names are sorted because the order
                    // GetObjects returns is not checked.
                    Assert.Equal(new[] { "first", "second" }, client.GetObjects().Cast<Counter>().Select(c => c.Name.Value).OrderBy(n => n));
                }
            }
        }
    }
}
