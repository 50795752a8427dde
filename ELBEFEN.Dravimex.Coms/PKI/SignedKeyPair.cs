namespace ELBEFEN.Dravimex.Coms.PKI
{
    /// <summary>
    /// A certificate together with the private key of the public key it certifies: the identity a
    /// server (or a client) presents in the PKI handshake.
    /// </summary>
    public class SignedKeyPair
    {
        public readonly Certificate Certificate;
        public readonly PrivateKey PrivateKey;

        public SignedKeyPair(Certificate certificate, PrivateKey privateKey)
        {
            Certificate = certificate;
            PrivateKey = privateKey;
        }
    }
}
