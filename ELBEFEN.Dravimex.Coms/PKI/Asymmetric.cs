/*
 * Numeric ids, starting at 1, for the supported symmetric and asymmetric algorithms.
 */
using System.Security.Cryptography;
using ELBEFEN.Dravimex.Coms.Serialization.BinarySerialization;

namespace ELBEFEN.Dravimex.Coms.PKI
{
    public enum SymmetricAlgorithms
    {
        AES = 1,
        TripleDES = 2
    }

    public enum AsymmetricAlgorithms
    {
        RSA = 1
    }
}
