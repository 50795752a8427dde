// Example of 002 Coms: a remote call through a relay, and real-time object sync over a stream.
using System;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using ELBEFEN.Dravimex.Coms.Net;
using ELBEFEN.Dravimex.Coms.Net.Relay;
using ELBEFEN.Dravimex.Coms.ObjectModel.RealTimeSync;
using ELBEFEN.Dravimex.Coms.ProxyServices;

[ServiceTarget("Greeter")]
public interface IGreeter { string Greet(string name); }

public class Greeter : Service, IGreeter
{
    public string Greet(string name) { return "Hello, " + name; }
}

public class Note : RealTimeObject
{
    public readonly StringProperty Text = new StringProperty();
    /// <summary>
    /// Registered under id 1 in the constructor, so each Note instance carries the property.
    /// </summary>
    public Note() { AddProperty(1, Text); }
}

public static class Program
{
    /// <summary>
    /// Port 0 lets the OS choose a free port; the listener is stopped at once and only the number
    /// is returned.
    /// </summary>
    static int FreePort()
    {
        var l = new TcpListener(IPAddress.Loopback, 0);
        l.Start();
        int port = ((IPEndPoint) l.LocalEndpoint).Port;
        l.Stop();
        return port;
    }

    public static void Main()
    {
        // A server with a service, a relay in front of it, and a call made through the relay.
        int serverPort = FreePort(), relayPort = FreePort();
        var server = new EnhancedRadixConnectionSocketServer(new IPEndPoint(IPAddress.Loopback, serverPort));
        server.ServiceRegistry.RegisterServiceTypes(new[] { typeof(Greeter) });
        server.Start();
        var relay = new SocketConnectionRelayServer(new IPEndPoint(IPAddress.Loopback, relayPort));
        // The client below connects to relayPort only, and the relay forwards it to the server's
        // port.
        relay.RelayEndPoint = new SocketConnectionRelayServer.HostEndPoint("127.0.0.1", serverPort);
        relay.Start();
        var conn = new SocketRadixConnection("ComsExample", "tcp://127.0.0.1:" + relayPort);
        conn.Connect();
        Console.WriteLine("relay call: " + Service.CreateProxy<IGreeter>(conn).Greet("relay"));
        // Disposed in the reverse order of starting.
        conn.Dispose();
        relay.Dispose();
        server.Dispose();

        // A real-time host with one object; a client attached over a TCP stream sees the change.
        var host = new RealTimeHost();
        var note = host.RegisterObject<Note>();
        note.Text.Value = "first";
        // This listener exists only to pair the TcpClient below with one accepted server-side
        // socket.
        var listener = new TcpListener(IPAddress.Loopback, 0);
        listener.Start();
        var tcp = new TcpClient();
        tcp.Connect(IPAddress.Loopback, ((IPEndPoint) listener.LocalEndpoint).Port);
        // AcceptSocket runs after tcp.Connect, so a pending connection is already waiting; true
        // makes the stream own the socket.
        host.AttachCommunicator(new NetworkStream(listener.AcceptSocket(), true));
        listener.Stop();
        var client = new RealTimeClient(new ClientStreamCommunicator(tcp.GetStream()));
        var seen = new AutoResetEvent(false);
        // Both handlers are attached before Start so the initial state is not missed.
        client.DomainStateReceived += (s, e) => { Console.WriteLine("client state: " + ((Note) e.Objects[0]).Text.Value); seen.Set(); };
        client.ObjectChanged += (s, e) => { Console.WriteLine("client change: " + ((Note) e.Object).Text.Value); seen.Set(); };
        client.Start();
        // Each WaitOne uses up one Set: the first waits for the initial state, the second for the
        // change, each for up to 10 seconds.
        seen.WaitOne(10000);
        // The change is made only after the client has its state, so it arrives as an
        // ObjectChanged event.
        note.Text.Value = "second";
        seen.WaitOne(10000);
        client.Dispose();
        host.Dispose();
    }
}
