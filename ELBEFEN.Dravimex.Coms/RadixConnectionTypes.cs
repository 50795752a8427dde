/*
 * Definitions shared by connections. Byte codes tag what a connection stream carries.
 * IRadixConnectionOwner is what a RadixConnection asks for its service engine, registry selection,
 * service lookup for remote calls, SSL and PKI settings, certificate trust and Nagle setting. The
 * SSL and PKI mode enums complete the set, and PKIMode is byte-sized.
 */
using ELBEFEN.Dravimex.Coms.Transmission;
using ELBEFEN.Dravimex.Coms.ProxyServices;

namespace ELBEFEN.Dravimex.Coms
{
    public static class ConnectionStreamTypes
    {
        public const byte MethodCall = 1;
        public const byte ChannelDescriptor = 2;
        public const byte SubConnectionDescriptor = 3;
        /// <summary>
        /// These bound a block of codes from 100 to 124, apart from the single codes 1 to 3.
        /// </summary>
        public const byte SubConnectionRangeStart = 100;
        public const byte SubConnectionRangeEnd = 124;
    }

    public interface IRadixConnectionOwner
    {
        ServiceEngine ServiceEngine { get; }
        ServiceRegistrySelectionModes RemoteCallRegistrySelection { get; }
        ServiceInfo FindServiceInfoForRemoteCall(RadixConnection connection, ProxyMethodCall methodCall);
        SSLMode SSLMode { get; }
        System.Security.Cryptography.X509Certificates.X509Certificate2 HostSSLCertificate { get; }
        PKIMode PKIMode { get; }

        PKI.SignedKeyPair SignedPKIKey { get; }
        bool IsTrustedCertificate(PKI.Certificate certificate);
        bool ServerRequiresClientPKICertificate { get; }
        bool ServerValidatesClientPKICertificateWhenNotRequired { get; }
        bool EnableNagle { get; }
    }

    public enum SSLMode
    {
        None = 0,
        Standard = 1,               
        EncryptionOnly = 2 
    }

    public enum PKIMode : byte
    {
        None = 0,
        AuthenticateOnly = 1,
        AuthenticateAndEncrypt = 2
    }
}
