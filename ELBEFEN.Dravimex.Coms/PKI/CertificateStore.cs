/*
 * Holds certificates in a list, and every access locks on that list, so the check and insert in
 * Add never interleave with another call.
 */
using System.Collections.Generic;

namespace ELBEFEN.Dravimex.Coms.PKI
{
    /// <summary>
    /// A thread safe set of trusted certificates, compared by value.
    /// </summary>
    public class CertificateStore
    {
        private readonly List<Certificate> _certificates = new List<Certificate>();

        public void Add(Certificate certificate)
        {
            lock (_certificates)
            {
                // Checking first keeps a certificate out if the list's equality test already finds
                // it, so adding it again does nothing.
                if (!_certificates.Contains(certificate))
                    _certificates.Add(certificate);
            }
        }

        public bool Contains(Certificate certificate)
        {
            lock (_certificates)
                return _certificates.Contains(certificate);
        }
    }
}
