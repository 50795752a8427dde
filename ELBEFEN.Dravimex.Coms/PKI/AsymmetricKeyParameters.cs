using System;
using ELBEFEN.Dravimex.Coms.Serialization;
using System.IO;

namespace ELBEFEN.Dravimex.Coms.PKI
{
    /// <summary>
    /// Represents a base class of asymmetric key parameters 
    /// used by asymmetric encryption algorithms.
    /// </summary>
    public abstract class AsymmetricKeyParameters : ISerializableEx
    {
        /// <summary>
        /// Filled on the first GetHashCode call and never cleared, so whatever GenerateHashCode
        /// reads must not change after the instance has been hashed.
        /// </summary>
        private int? _hashCode; // hash code

        /// <summary>
        /// Gets the asymmetric encryption algorithm type.
        /// </summary>
        /// <value>The algorithm type.</value>
        public abstract AsymmetricAlgorithms Algorithm
        {
            get;
        }

        /// <summary>
        /// Ensures a copy of the parameters only contains information
        /// for encryption, i.e. public parameters.
        /// </summary>
        /// <returns>
        /// Returns the instance if the parameter only contains the dpublic key.
        /// Otherwise, it creates a copy containing only the public key and 
        /// returns it.
        /// </returns>
        public abstract AsymmetricKeyParameters EnsurePublicOnly();

        /// <summary>
        /// Gets whether contains any private parameter information.
        /// </summary>
        /// <value>
        /// 	<c>true</c> if it contains any private parameter information; 
        /// otherwise, <c>false</c>.
        /// </value>
        public abstract bool HasPrivateParameters
        {
            get;
        }

        /// <summary>
        /// Whether contains the public key parameters only.
        /// </summary>
        /// <value>
        /// 	<c>true</c> if it contains the public key parameters only; 
        /// otherwise, <c>false</c>.
        /// </value>
        public abstract bool HasPublicParametersOnly
        {
            get;
        }

        public abstract bool Equals(AsymmetricKeyParameters otherParams);

        /// <summary>
        /// Runs only while the cache is empty; its result is reused for the life of the instance.
        /// </summary>
        protected abstract int GenerateHashCode();

        internal abstract void WriteCertSigningData(BinaryWriter writer);

        #region Def. operators

        public static bool operator ==(AsymmetricKeyParameters params1,
            AsymmetricKeyParameters params2)
        {
            // ReferenceEquals avoids re-entering this operator. Two nulls are equal, one null is
            // not, and only non-null pairs reach Equals.
            if (ReferenceEquals(params1, null) && ReferenceEquals(params2, null))
                return true;
            if (ReferenceEquals(params1, null) || ReferenceEquals(params2, null))
                return false;
            return params1.Equals(params2);
        }

        public static bool operator !=(AsymmetricKeyParameters params1,
            AsymmetricKeyParameters params2)
        {
            // Defined through == so the two operators cannot disagree.
            return !(params1 == params2);
        }
        
        #endregion

        /// <summary>
        /// The base writes and reads nothing, not even the hash cache; overrides must read fields
        /// back in the order they write them.
        /// </summary>
        protected virtual void OnSerialize(SerializationWriter writer)
        { }

        protected virtual void OnDeserialize(SerializationReader reader)
        { }

        public override bool Equals(object obj)
        {
            if (obj is AsymmetricKeyParameters)
                return Equals((AsymmetricKeyParameters)obj);
            // Other types and null fall to object.Equals, which compares references, so they never
            // equal a parameters instance.
            return base.Equals(obj);
        }

        public override int GetHashCode()
        {
            if (_hashCode == null)
            {
                _hashCode = GenerateHashCode();
            }
            return (int)_hashCode;
        }

        #region ISerializableEx Members

        void ISerializableEx.Serialize(SerializationWriter writer, object state)
        {
            OnSerialize(writer);
        }

        void ISerializableEx.Deserialize(SerializationReader reader, object state)
        {
            OnDeserialize(reader);
        }

        #endregion
    }
}
