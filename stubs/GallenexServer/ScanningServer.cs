// Stand-in for the GALLENEX server: 002's socket server on this machine (127.0.0.1) with the
// scanning service registered, and the store its calls work on.
using System;
using System.Net;
using ELBEFEN.Dravimex.Coms.Net;
using ELBEFEN.Dravimex.Coms.ProxyServices;

namespace GallenexServer
{
    public class ScanningServer : EnhancedRadixConnectionSocketServer
    {
        private readonly ServerStore _store;

        public ScanningServer(int port, ServerStore store)
            : base(IPAddress.Loopback, port)
        {
            _store = store;
            ServiceRegistry = new ServiceRegistry(new[] { typeof(ScanningService) });
        }

        public ServerStore Store
        {
            get { return _store; }
        }
    }
}
