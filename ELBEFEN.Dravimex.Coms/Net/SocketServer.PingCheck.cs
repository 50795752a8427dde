using System;
using ELBEFEN.Dravimex.Coms.Transmission;

namespace ELBEFEN.Dravimex.Coms.Net
{
    public abstract partial class SocketServer<TConnection>
    {
        /// <summary>
        /// The ping timer's tick: pings every connection that ShouldPing picks and disconnects
        /// those whose ping fails, then raises ConnectionCheck and runs OnPingCheck.
        /// </summary>
        private void PingCheck(object state)
        {
            try
            {
                TConnection[] connections = Connections;
                foreach (TConnection connection in connections)
                {
                    try
                    {
                        if (ShouldPing(connection) &&
                            PingResultEval.IsFailedPing(connection.Ping(PingTimeout)))
                        {
                            connection.Disconnect();
                        }
                    }
                    catch
                    {
                    }
                }

                OnConnectionCheck(new ConnectionsEventArgs(connections));
                OnPingCheck();
            }
            catch
            {
            }
        }
    }
}
