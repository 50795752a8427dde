/*
 * Generates a fresh 2048-bit RSA key pair and keeps its full parameters, including the private
 * part. Each read of PublicKey builds a new public-only key from those parameters.
 */
using System;
using System.Security.Cryptography;

namespace ELBEFEN.Dravimex.Coms.PKI
{
    /// <summary>
    /// A full asymmetric key pair; it signs and decrypts, and hands out its PublicKey.
    /// </summary>
    public class PrivateKey : AsymmetricKey
    {
        internal const int RSAKeySize = 2048;

        public PrivateKey(AsymmetricAlgorithms algorithm)
            : base(GenerateParameters(algorithm))
        {
        }

        private static AsymmetricKeyParameters GenerateParameters(AsymmetricAlgorithms algorithm)
        {
            if (algorithm != AsymmetricAlgorithms.RSA)
                throw new NotSupportedException();
            using (RSACryptoServiceProvider rsa = new RSACryptoServiceProvider(RSAKeySize))
            {
                // This keeps the generated key out of a persisted key container, so only the
                // exported parameters outlive the provider.
                rsa.PersistKeyInCsp = false;
                return new RSAKeyParameters(rsa.ExportParameters(true));
            }
        }

        public PublicKey PublicKey
        {
            get { return new PublicKey(Parameters); }
        }
    }
}
