using System;
using ELBEFEN.Dravimex.Coms.Serialization;
using System.Security.Cryptography;
using ELBEFEN.Dravimex.Coms.Serialization.BinarySerialization;
using System.IO;
using BinaryReader = ELBEFEN.Dravimex.Coms.Serialization.BinarySerialization.BinaryReader;
using BinaryWriter = ELBEFEN.Dravimex.Coms.Serialization.BinarySerialization.BinaryWriter;

namespace ELBEFEN.Dravimex.Coms.PKI
{
    /// <summary>
    /// Represents a base class for asymmetric keys which contains the 
    /// asymmetric key parameters.
    /// </summary>
    public abstract class AsymmetricKey
        : ISerializableEx
    {
        /// <summary>
        /// Algorithm and GetHashCode dereference this without a check, so it must be set by the
        /// constructor or OnDeserialize before they are used.
        /// </summary>
        private AsymmetricKeyParameters _parameters;

        #region Operators

        public static bool operator ==(AsymmetricKey key1, AsymmetricKey key2)
        {
            if (ReferenceEquals(key1, null) && ReferenceEquals(key2, null))
                return true;
            if (ReferenceEquals(key1, null) || ReferenceEquals(key2, null))
                return false;
            return key1.Equals(key2);
        }

        public static bool operator !=(AsymmetricKey key1, AsymmetricKey key2)
        {
            return !(key1 == key2);
        }

        #endregion

        protected AsymmetricKey(AsymmetricKeyParameters parameters)
        {
            _parameters = parameters;
        }

        protected virtual void OnSerialize(SerializationWriter writer)
        {
            // The parameters are the only base-level data; subclass overrides must call the base
            // at the same position in both OnSerialize and OnDeserialize.
            writer.WriteSerializableAbstractObject(_parameters);
        }

        protected virtual void OnDeserialize(SerializationReader reader)
        {
            _parameters = reader.ReadSerializableAbstractObject<AsymmetricKeyParameters>();
        }
        
        /// <summary>
        /// Gets the asymmetric encryption algorithm used by the key.
        /// </summary>
        /// <value>The algorithm type.</value>
        public AsymmetricAlgorithms Algorithm
        {
            get
            {
                return _parameters.Algorithm;
            }
        }

        /// <summary>
        /// Gets the asymmetric key parameters.
        /// </summary>
        /// <value>The instance of a subclass of 
        /// <see cref="AsymmetricKeyParameters"/>.</value>
        public AsymmetricKeyParameters Parameters
        {
            get
            {
                return _parameters;
            }
        }

        #region def.

        /// <summary>
        /// Determines if a given key is equal to the current instance.
        /// </summary>
        /// <param name="otherKey">The other key.</param>
        /// <returns><c>true</c> if the keys are equal;
        /// otherwise, <c>false</c></returns>
        public virtual bool Equals(AsymmetricKey otherKey)
        {
            // otherKey must not be null; the == operator and Equals(object) filter null out first.
            // Parameters are compared with ==, which also handles null parameters on either side.
            return Algorithm == otherKey.Algorithm &&
                Parameters == otherKey.Parameters;
        }

        public override bool Equals(object obj)
        {
            return obj is AsymmetricKey && Equals((AsymmetricKey)obj);
        }

        public override int GetHashCode()
        {
            // Equal keys have equal parameters, so hashing the parameters alone keeps hashing
            // consistent with equality.
            return Parameters.GetHashCode();
        }

        #endregion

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

        /// <summary>
        /// Creates an instance of a <see cref="RSACryptoServiceProvider"/>
        /// from the key's parameters.
        /// </summary>
        /// <returns>An instance of <see cref="RSACryptoServiceProvider"/></returns>
        public RSACryptoServiceProvider CreateAlgorithm()
        {
            // Only RSA is supported; any other algorithm throws InvalidOperationException.
            if (Algorithm == AsymmetricAlgorithms.RSA)
            {
                var cspParams = new CspParameters();
                // Keeps the key container in the machine store instead of the user profile, which
                // may not be loaded in service processes.
                cspParams.Flags = CspProviderFlags.UseMachineKeyStore;
                var alg = new RSACryptoServiceProvider(cspParams);
                // Assumes RSA keys hold RSAKeyParameters. The caller owns the returned provider
                // and should dispose it.
                alg.ImportParameters(((RSAKeyParameters)Parameters).Parameters);
                return alg;
            }
            throw new InvalidOperationException();
        }

        /// <summary>
        /// Deserialized a key from a byte array.
        /// </summary>
        /// <param name="data">Byte array containing the key.</param>
        /// <returns>An instance of <see cref="AsymmetricKey"/>.</returns>
        public static AsymmetricKey FromByteArray(byte[] data)
        {
            // The data must come from ToByteArray, which writes the same abstract-object layout
            // that is read here.
            BinaryReader reader = new BinaryReader(data);
            return reader.ReadSerializableAbstractObject<AsymmetricKey>();
        }

        /// <summary>
        /// Deserialized a key from a byte array.
        /// </summary>
        /// <param name="data">Byte array containing the key.</param>
        /// <returns>An instance of the specified subclass <typeparamref name="T"/>.</returns>
        public static T FromByteArray<T>(byte[] data)
            where T : AsymmetricKey
        {
            BinaryReader reader = new BinaryReader(data);
            return reader.ReadSerializableAbstractObject<T>();
        }

        /// <summary>
        /// Serializes the key to a byte array.
        /// </summary>
        /// <returns>Bytes of the serialized representation of the key.</returns>
        public byte[] ToByteArray()
        {
            MemoryStream ms = new MemoryStream();
            BinaryWriter writer = new BinaryWriter(ms);
            writer.WriteSerializableAbstractObject(this);
            return ms.ToArray();
        }
    }

}
