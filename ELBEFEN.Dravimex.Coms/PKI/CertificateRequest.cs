using System;

namespace ELBEFEN.Dravimex.Coms.PKI
{
    /// <summary>
    /// What a certificate authority is asked to sign: a public key, its subjects and an expiry.
    /// </summary>
    public class CertificateRequest
    {
        public PublicKey PublicKey;
        public DateTime ExpirationDate;
        public CertificateSubjectCollection Subjects = new CertificateSubjectCollection();
    }
}
