/*
 * Tests of secured connections. One checks that the tcpes scheme gives an encryption-only SSL
 * connection that still carries calls. The other builds two certificate authorities and a server
 * identity signed by one of them: a client that trusts the signing CA through the URL query
 * authenticates and calls, and one that trusts only the other CA is refused while connecting.
 */
using System;
using ELBEFEN.Dravimex.Coms;
using ELBEFEN.Dravimex.Coms.Net;
using ELBEFEN.Dravimex.Coms.PKI;
using ELBEFEN.Dravimex.Coms.ProxyServices;
using Xunit;

namespace Security.Tests.Coms
{
    public class NetSecureConnectionTests
    {
        [Fact]
        public void EncryptionOnlySsl_CarriesCall()
        {
            int port;
            using (EnhancedRadixConnectionSocketServer server = NetTestHost.StartServer(out port))
            using (NetTestClient client = new NetTestClient("tcpes://127.0.0.1:" + port))
            {
                client.Connect();

                Assert.Equal(SSLMode.EncryptionOnly, client.SSLMode);
                Assert.Equal("a,b", Service.CreateProxy<IEchoService>(client).Join(",", new[] { "a", "b" }));
            }
        }

        private static CertificateAuthority CreateCA(string name)
        {
            // An RSA authority whose signing certificate expires one day from now, long enough for
            // a test run.
            CertificateAuthority ca = new CertificateAuthority(name, AsymmetricAlgorithms.RSA);
            ca.GenerateCASigningCertificate(DateTime.UtcNow.AddDays(1));
            return ca;
        }

        private static string TrustQuery(CertificateAuthority ca)
        {
            // Puts the CA certificate into the URL as base64 under trustedcert, which tells the
            // client which issuer to accept.
            return "trustedcert=" + Convert.ToBase64String(ca.CASigningCertificate.ToByteArray());
        }

        [Fact]
        public void Pki_ServerKeySignedByTrustedCA_CarriesCall_AndOtherCAIsRefused()
        {
            CertificateAuthority ca = CreateCA("Tests CA");
            CertificateAuthority otherCa = CreateCA("Other CA");
            PrivateKey serverKey = new PrivateKey(AsymmetricAlgorithms.RSA);
            CertificateRequest request = new CertificateRequest();
            request.PublicKey = serverKey.PublicKey;
            request.ExpirationDate = DateTime.UtcNow.AddDays(1);
            // The host subject matches the host in the client URLs below.
            request.Subjects.Add(new HostSubject("127.0.0.1"));
            SignedKeyPair serverIdentity = new SignedKeyPair(ca.CreateSignedCertificate(request), serverKey);

            int port;
            // The identity is set through the configure callback, which StartServer runs before
            // Start.
            using (EnhancedRadixConnectionSocketServer server = NetTestHost.StartServer(out port, s => s.SignedPKIServerKey = serverIdentity))
            {
                using (NetTestClient client = new NetTestClient("tcp://127.0.0.1:" + port + "/?pki=on&" + TrustQuery(ca)))
                {
                    client.Connect();

                    Assert.Equal(PKIMode.AuthenticateAndEncrypt, client.PKIMode);
                    Assert.Equal("p.k.i", Service.CreateProxy<IEchoService>(client).Join(".", new[] { "p", "k", "i" }));
                }

                using (NetTestClient client = new NetTestClient("tcp://127.0.0.1:" + port + "/?pki=on&" + TrustQuery(otherCa)))
                {
                    Exception refused = Record.Exception(() => client.Connect());

                    Assert.IsType<RadixConnection.ConnectionFailedException>(refused);
                    // The connection fails inside Connect, with the reason in the message, and the
                    // client is left disconnected.
                    Assert.Contains("issuer is not trusted", refused.Message);
                    Assert.False(client.IsConnected);
                }
            }
        }
    }
}
