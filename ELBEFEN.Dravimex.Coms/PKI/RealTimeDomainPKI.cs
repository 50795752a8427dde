using ELBEFEN.Dravimex.Coms.Serialization;
using System.Security.Cryptography;
using ELBEFEN.Dravimex.Coms.Serialization.BinarySerialization;
using System.Security.Cryptography.X509Certificates;
using ELBEFEN.Dravimex.Coms.ProxyServices;

namespace ELBEFEN.Dravimex.Coms.PKI
{
}
