/*
 * Contracts between a persistent-connection provider and its host. The connection raises
 * Disconnected and reports IsConnected. The host tells the provider whether it is active and
 * persistent, creates a connection for a foreground or background request, and opens that
 * connection with a callback for disconnects.
 */
using System;

namespace ELBEFEN.Dravimex.Coms.Net
{
	public interface IPersistentConnection
	{
		event EventHandler Disconnected;
		bool IsConnected { get; }
		void Disconnect();
	}

    /// <summary>
    /// Adds hooks around connection setup: OnStartConnection returns an object, and OnEndConnection
    /// receives an object as state, with the same provider and background flag.
    /// </summary>
    public interface IPersistentConnectionHost2<TConnection> : IPersistentConnectionHost<TConnection> where TConnection : class, IPersistentConnection
    {
        object OnStartConnection(PersistentConnectionProvider<TConnection> provider, bool isBackgroundRequest);
        void OnEndConnection(PersistentConnectionProvider<TConnection> provider, bool isBackgroundRequest, object state);
    }

    public interface IPersistentConnectionHost<TConnection> where TConnection : class, IPersistentConnection
	{
		bool IsActive(PersistentConnectionProvider<TConnection> provider);
        bool IsPersistent(PersistentConnectionProvider<TConnection> provider);
        TConnection CreateConnection(PersistentConnectionProvider<TConnection> provider, bool isBackgroundRequest);
        void OpenConnection(PersistentConnectionProvider<TConnection> provider, TConnection connection, EventHandler disconnectedCallback);
	}
}
