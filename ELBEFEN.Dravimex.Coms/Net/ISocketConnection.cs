/*
 * Contracts for three things: a socket connection that connects, disconnects, pings with a timeout
 * and records its last send and receive times; raw Socket and Stream access; and a persistent
 * connection that can be pinged.
 */
using System;
using System.IO;
using System.Net.Sockets;
using ELBEFEN.Dravimex.Coms.Transmission;

namespace ELBEFEN.Dravimex.Coms.Net
{
	public interface ISocketConnection
	{
		event EventHandler Disconnected;

		void Connect();

		void Disconnect();

		PingResult Ping(TimeSpan timeout);

		bool IsConnected { get; }
		DateTime LastReceiveTime { get; }
		DateTime LastSendTime { get; }
	}

	public interface ISocketStream
	{
		Socket Socket { get; }

		Stream Stream { get; }
	}

    public interface IPingablePersistentConnection : IPersistentConnection
    {
        DateTime LastReceiveTime { get; }
        PingResult Ping(TimeSpan pingTimeout);
    }
}
