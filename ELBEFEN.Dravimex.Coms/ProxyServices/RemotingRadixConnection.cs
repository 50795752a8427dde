using System.Security.Cryptography.X509Certificates;
using ELBEFEN.Dravimex.Coms.Transmission;
using ELBEFEN.Dravimex.Coms.PKI;
using ELBEFEN.Dravimex.Coms.Serialization.BinarySerialization;
using ELBEFEN.Dravimex.Coms.ProxyServices;
using ELBEFEN.Dravimex.Coms.Net;

namespace ELBEFEN.Dravimex.Coms.ProxyServices
{
}
