namespace ELBEFEN.Dravimex.Coms.PKI
{
    /// <summary>
    /// The public part of an asymmetric key; what a certificate carries.
    /// </summary>
    public class PublicKey : AsymmetricKey
    {
        public PublicKey(AsymmetricKeyParameters parameters)
            : base(parameters.EnsurePublicOnly())
        {
        }

        internal void WriteCertSigningData(System.IO.BinaryWriter writer)
        {
            Parameters.WriteCertSigningData(writer);
        }
    }
}
