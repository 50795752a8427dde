/*
 * Holds a symmetric cipher choice with its key and IV. It can take them from an existing algorithm
 * object, generate them fresh at a given key size, or accept raw bytes. It turns them back into
 * .NET algorithm objects, encryptor and decryptor transforms, or a stream wrapper. The three
 * public fields are the only state, and every conversion reads them as they stand at call time.
 * The byte form writes, in a fixed order, the algorithm as an integer, then the key, then the IV.
 */
using System;
using System.Security.Cryptography;
using ELBEFEN.Dravimex.Coms.Serialization;
using ELBEFEN.Dravimex.Coms.Cryptography;

namespace ELBEFEN.Dravimex.Coms.PKI
{
	public class SymmetricKey : ISerializableEx
	{
		public SymmetricAlgorithms Algorithm;
		public byte[] Key;
		public byte[] IV;

		public SymmetricKey(SymmetricAlgorithm symmetricAlgorithm)
		{
			// Only Rijndael subclasses map to AES, so an instance derived from Aes but not from
			// Rijndael, or any other cipher, reaches the exception.
			if (symmetricAlgorithm is Rijndael)
			{
				Algorithm = SymmetricAlgorithms.AES;
			}
			else if (symmetricAlgorithm is TripleDES)
			{
				Algorithm = SymmetricAlgorithms.TripleDES;
			}
			else
			{
				throw new ApplicationException("Algorithm not supported.");
			}
			Key = symmetricAlgorithm.Key;
			IV = symmetricAlgorithm.IV;
		}

		public SymmetricKey(SymmetricAlgorithms algorithm, int keySize)
		{
			Algorithm = algorithm;

			SymmetricAlgorithm alg = null;
			switch (Algorithm)
			{
				case SymmetricAlgorithms.AES:
					alg = new RijndaelManaged();
					break;
				case SymmetricAlgorithms.TripleDES:
					alg = new TripleDESCryptoServiceProvider();
					break;
			}

			if (alg == null)
			{
				throw new ApplicationException("Unknown algorithm.");
			}

			// Changing KeySize discards any key, so the Key and IV read next are freshly
			// generated. A size of 256 on AES gives a 32-byte key and a 16-byte IV, and 192 on
			// TripleDES gives a 24-byte key and an 8-byte IV; a size the cipher rejects throws
			// here.
			alg.KeySize = keySize;

			Key = alg.Key;
			IV = alg.IV;
		}

		public SymmetricKey(SymmetricAlgorithms algorithm, byte[] key, byte[] iv)
		{
			Algorithm = algorithm;
			Key = key;
			IV = iv;
		}

		protected virtual void OnSerialize(SerializationWriter writer, object state)
		{
			// OnDeserialize reads these back in this same order, so changing one side without the
			// other breaks every stored key.
			writer.WriteEnumInteger(Algorithm);
			writer.WriteByteArray(Key);
			writer.WriteByteArray(IV);
		}

		protected virtual void OnDeserialize(SerializationReader reader, object state)
		{
			Algorithm = reader.ReadEnumInteger<SymmetricAlgorithms>();
			Key = reader.ReadByteArray();
			IV = reader.ReadByteArray();
		}

		#region ISerializableEx Members

		void ISerializableEx.Serialize(SerializationWriter writer, object state)
		{
			this.OnSerialize(writer, state);
		}

		void ISerializableEx.Deserialize(SerializationReader reader, object state)
		{
			this.OnDeserialize(reader, state);
		}

		#endregion

		private SymmetricAlgorithm CreateAlgorithm(bool setKeys)
		{
			SymmetricAlgorithm alg;
			if (Algorithm == SymmetricAlgorithms.AES)
			{
				alg = new RijndaelManaged();
			}
			else if (Algorithm == SymmetricAlgorithms.TripleDES)
			{
				alg = new TripleDESCryptoServiceProvider();
			}
			else
			{
				throw new InvalidOperationException();
			}

			// The encryptor and decryptor pass false and hand Key and IV to CreateEncryptor and
			// CreateDecryptor as arguments instead.
			if (setKeys)
			{
				alg.Key = Key;
				alg.IV = IV;
			}
			return alg;
		}

		public SymmetricAlgorithm CreateAlgorithm()
		{
			return CreateAlgorithm(true);
		}

		public ICryptoTransform CreateEncryptor()
		{
			SymmetricAlgorithm alg = CreateAlgorithm(false);
			return alg.CreateEncryptor(Key, IV);
		}

		public ICryptoTransform CreateDecryptor()
		{
			SymmetricAlgorithm alg = CreateAlgorithm(false);
			return alg.CreateDecryptor(Key, IV);
		}

		public Cryptography.CryptoStream CreateCryptoStream(System.IO.Stream stream, bool closeUnderlyingStream)
		{
			return new Cryptography.CryptoStream(stream, this.CreateAlgorithm(), closeUnderlyingStream);
		}

		/// <summary>
		/// Reverses ToByteArray, so bytes from that method come back here as a key with the same
		/// algorithm, key and IV.
		/// </summary>
		public static SymmetricKey FromByteArray(byte[] data)
		{
			Serialization.BinarySerialization.BinaryReader binReader = new Serialization.BinarySerialization.BinaryReader(data);
			return binReader.ReadSerializableAbstractObject<SymmetricKey>();
		}

		public virtual byte[] ToByteArray()
		{
			System.IO.MemoryStream ms = new System.IO.MemoryStream();
			Serialization.BinarySerialization.BinaryWriter binWriter = new Serialization.BinarySerialization.BinaryWriter(ms);
			binWriter.WriteSerializableAbstractObject(this);

			return ms.ToArray();
		}
	}
}
