using System;
using ELBEFEN.Dravimex.Coms.Net;
using ELBEFEN.Dravimex.Coms.ProxyServices;

namespace VALDEZO.GALLENEX.Scanning.Common.Net
{
    /// <summary>
    /// A connection from a scanning agent to the GALLENEX server at url, whose ScanningService
    /// makes its calls over this connection.
    /// </summary>
    public class ScanningGallenexHostConnection : SocketRadixConnection
    {
        private readonly Guid _agentInstanceID;
        private IScanningService _scanningService;

        public ScanningGallenexHostConnection(string applicationName, Guid agentInstanceId, string url)
            : base(applicationName, url)
        {
            _agentInstanceID = agentInstanceId;
        }

        public Guid AgentInstanceID
        {
            get { return _agentInstanceID; }
        }

        public IScanningService ScanningService
        {
            get
            {
                if (_scanningService == null)
                    _scanningService = Service.CreateProxy<IScanningService>(this);
                return _scanningService;
            }
        }
    }
}
