using System;
using System.Security.Cryptography;
using System.IO;

using ELBEFEN.Dravimex.Coms.Serialization;

namespace ELBEFEN.Dravimex.Coms.PKI
{
    /// <summary>
    /// Holds RSA key material. It can be stored, compared, and reduced to its public part.
    /// </summary>
    public class RSAKeyParameters : AsymmetricKeyParameters
    {
        /// <summary>
        /// RSA key params
        /// </summary>
        public RSAParameters Parameters;
        public RSAKeyParameters(RSAParameters rsaParams)
        {
            this.Parameters = rsaParams;
        }

        public override AsymmetricAlgorithms Algorithm
        {
            get
            {
                return AsymmetricAlgorithms.RSA;
            }
        }

        #region CustomSerialization
        /// <summary>
        /// The eight arrays are written in a fixed order that OnDeserialize must match. Null
        /// private parts are written as they are, so a public-only key round-trips.
        /// </summary>
        protected override void OnSerialize(SerializationWriter writer)
        {
            base.OnSerialize(writer);
            writer.WriteByteArray(this.Parameters.Exponent);
            writer.WriteByteArray(this.Parameters.Modulus);
            writer.WriteByteArray(this.Parameters.D);
            writer.WriteByteArray(this.Parameters.DP);
            writer.WriteByteArray(this.Parameters.DQ);
            writer.WriteByteArray(this.Parameters.InverseQ);
            writer.WriteByteArray(this.Parameters.P);
            writer.WriteByteArray(this.Parameters.Q);
        }
        protected override void OnDeserialize(SerializationReader reader)
        {
            base.OnDeserialize(reader);
            RSAParameters p = new RSAParameters();
            p.Exponent = reader.ReadByteArray();
            p.Modulus = reader.ReadByteArray();
            p.D = reader.ReadByteArray();
            p.DP = reader.ReadByteArray();
            p.DQ = reader.ReadByteArray();
            p.InverseQ = reader.ReadByteArray();
            p.P = reader.ReadByteArray();
            p.Q = reader.ReadByteArray();
            this.Parameters = p;
        }
        #endregion CustomSerialization

        /// <summary>
        /// Produce binary data used for cert signing
        /// </summary>
        internal override void WriteCertSigningData(BinaryWriter writer)
        {
            // Only the public exponent and modulus feed the signing data, so the public and
            // private forms of one key give the same bytes.
            writer.Write(Parameters.Exponent);
            writer.Write(Parameters.Modulus);
        }

        /// <summary>
        /// Returns true if this type has at least the private params.
        /// </summary>
        /// Indicates whether the private parameters are not null.
        public override bool HasPrivateParameters
        {
            get
            {
                // True only when all eight parts are present. A key with some private parts
                // missing is neither full nor public-only.
                return Parameters.Exponent != null &&
                    Parameters.Modulus != null &&
                    Parameters.D != null &&
                    Parameters.DP != null &&
                    Parameters.DQ != null &&
                    Parameters.InverseQ != null &&
                    Parameters.P != null &&
                    Parameters.Q != null;
            }
        }

        public override bool HasPublicParametersOnly
        {
            get
            {
                return Parameters.Exponent != null &&
                    Parameters.Modulus != null &&
                    Parameters.D == null &&
                    Parameters.DP == null &&
                    Parameters.DQ == null &&
                    Parameters.InverseQ == null &&
                    Parameters.P == null &&
                    Parameters.Q == null;
            }
        }

        /// <summary>
        /// Make sure this instance only has public key parameters.
        /// If not, create a new parameter with only these parameters, and return it.
        /// </summary>
        public override AsymmetricKeyParameters EnsurePublicOnly()
        {
            // This returns the same instance when nothing private is held. Otherwise it returns a
            // new object that shares the exponent and modulus arrays with this one.
            if (HasPublicParametersOnly)
                return this;

            // No private params.
            return new RSAKeyParameters(
                new RSAParameters()
                {
                    Exponent = this.Parameters.Exponent,
                    Modulus = this.Parameters.Modulus
                });
        }

        /// <summary>
        /// Overloaded Equals method that compares RSA parameters
        /// </summary>
        public bool Equals(RSAKeyParameters otherRsaParams)
        {
            // All eight parts must match, so a public-only key never equals its private
            // counterpart.
            if (!Utils.ArraysEqual(this.Parameters.Exponent, otherRsaParams.Parameters.Exponent))
                return false;
            if (!Utils.ArraysEqual(this.Parameters.Modulus, otherRsaParams.Parameters.Modulus))
                return false;
            if (!Utils.ArraysEqual(this.Parameters.D, otherRsaParams.Parameters.D))
                return false;
            if (!Utils.ArraysEqual(this.Parameters.DP, otherRsaParams.Parameters.DP))
                return false;
            if (!Utils.ArraysEqual(this.Parameters.DQ, otherRsaParams.Parameters.DQ))
                return false;
            if (!Utils.ArraysEqual(this.Parameters.InverseQ, otherRsaParams.Parameters.InverseQ))
                return false;
            if (!Utils.ArraysEqual(this.Parameters.P, otherRsaParams.Parameters.P))
                return false;
            if (!Utils.ArraysEqual(this.Parameters.Q, otherRsaParams.Parameters.Q))
                return false;
            return true;
        }

        /// <summary>
        /// Overloaded Equals that accepts any key params, but returns false if not an
        /// RSAKeyParameters type.
        /// </summary>
        public override bool Equals(AsymmetricKeyParameters otherParams)
        {
            // The cast is reached only when the algorithm is RSA, because && short-circuits.
            return this.Algorithm == otherParams.Algorithm && 
                this.Equals((RSAKeyParameters)otherParams);
        }

        /// <summary>
        /// Generate a hash code based on the RSA components.
        /// </summary>
        protected override int GenerateHashCode()
        {
            // Calculate a hash by converting the Modulus into an integer (the Exponent is usually = 65537).  
            // Just to make a variable hash, we take the first 4 bytes.
            // If fewer than 4 bytes, we just pad the left with binary zeroes.
            if (this.Parameters.Modulus.Length >= 4)
                return Math.Abs(BitConverter.ToInt32(this.Parameters.Modulus, 0));
            // For a modulus of 1 to 3 bytes, the bytes are combined big-endian. For example,
            // {0x01, 0x02} gives 0x0102 = 258. An empty modulus gives 0.
            int i = 0;
            for (int j = 0; j < 4 && j < this.Parameters.Modulus.Length; ++j)
                i = (i << 8) + Parameters.Modulus[j];
            return i;
        }
    }
}
