/*
 * Accepting socket server that wraps every incoming connection in a SocketRadixConnection.
 * Listening and accepting are left to the EnhancedSocketServer base, and this class only supplies
 * the factory for each connection.
 */
using System.Net;
using System.Net.Sockets;

using ELBEFEN.Dravimex.Coms.Transmission;

namespace ELBEFEN.Dravimex.Coms.Net
{
    public class EnhancedRadixConnectionSocketServer : EnhancedSocketServer<SocketRadixConnection>
    {
        #region Constructors

        /// <summary>
        /// Each constructor passes its binding arguments to the base and then runs InitClass.
        /// </summary>
        public EnhancedRadixConnectionSocketServer()
        {
            InitClass();
        }

        public EnhancedRadixConnectionSocketServer(int port) : base(port)
        {
            InitClass();
        }

        public EnhancedRadixConnectionSocketServer(string bindingHost, int port)
            : base(bindingHost, port)
        {
            InitClass();
        }

        public EnhancedRadixConnectionSocketServer(string[] bindingHosts, int port)
            : base(bindingHosts, port)
        {
            InitClass();
        }

        public EnhancedRadixConnectionSocketServer(IPAddress address, int port)
            : base(address, port)
        {
            InitClass();
        }

        public EnhancedRadixConnectionSocketServer(IPAddress[] addresses, int port)
            : base(addresses, port)
        {
            InitClass();
        }

        public EnhancedRadixConnectionSocketServer(IPEndPoint endPoint)
            : base(endPoint)
        {
            InitClass();
        }

        public EnhancedRadixConnectionSocketServer(IPEndPoint[] endPoints)
            : base(endPoints)
        {
            InitClass();
        }

        #endregion

        /// <summary>
        /// Shared by every constructor as the one place for per-instance setup; its body is empty.
        /// </summary>
        private void InitClass()
        {
        }

        #region Overrides
        /// <summary>
        /// Factory the base server calls for each accepted stream. The connectionType byte is not
        /// used, so every stream gets a SocketRadixConnection that holds this server as its owner.
        /// </summary>
        protected override SocketRadixConnection CreateServerConnection(ISocketStream socketStream, byte connectionType)
        {
            return new SocketRadixConnection(socketStream, this);
        }
        #endregion
    }
}
