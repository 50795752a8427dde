/*
 * Models a certificate authority holding a name plus a private key, a signing certificate or a
 * bare public key, and uses them to issue and check certificates. A full authority starts with a
 * new private key. It then calls GenerateCASigningCertificate to make a self-signed certificate,
 * after which CreateSignedCertificate can issue certificates. Issued certificates record a
 * PublicOnly copy as their issuer, which has no private key. Signing and verification hash
 * Certificate.GetSigningData with SHA1 and use RSA PKCS#1 signatures.
 */
using System;
using System.Security.Cryptography;

namespace ELBEFEN.Dravimex.Coms.PKI
{
	public class CertificateAuthority : Serialization.ISerializableEx
	{
		protected int SerializationVersion;
	
		public static bool operator == (CertificateAuthority ca1, CertificateAuthority ca2)
		{
			if (object.ReferenceEquals (ca1, null) && object.ReferenceEquals (ca2, null))
			{
				// Both objects are null; they're equal
				return true;
			}
			if (object.ReferenceEquals (ca1, null) || object.ReferenceEquals (ca2, null))
			{
				return false;
			}
			return ca1.Equals (ca2);
		}
	
		public static bool operator != (CertificateAuthority ca1, CertificateAuthority ca2)
		{
			return !(ca1 == ca2);
		}

		/// <summary>
		/// Which of these are set depends on the constructor: private key, signing certificate,
		/// both, or only a public key.
		/// </summary>
		private string _name;
		private PrivateKey _privateKey;
		private Certificate _caSigningCertificate;
		private PublicKey _publicKey;

		private CertificateAuthority (string name)
		{
			SerializationVersion = CurrentImplementationVersion;

			_name = name;
		}

		private CertificateAuthority (string name, PublicKey publicKey) : this (name)
		{
			_publicKey = publicKey;
		}

		public CertificateAuthority (string name, AsymmetricAlgorithms algorithm) : this (name)
		{
			_privateKey = new PrivateKey (algorithm);
		}

		/// <summary>
		/// Takes its name from the certificate's issuer, which for a certificate from
		/// GenerateCASigningCertificate is the authority's own name; the issuer must be non-null.
		/// </summary>
		public CertificateAuthority (SignedKeyPair keyPair) : this (keyPair.Certificate.Issuer.Name)
		{
			_privateKey = keyPair.PrivateKey;
			_caSigningCertificate = keyPair.Certificate;
		}

		/// <summary>
		/// Without a private key this instance can verify certificates but not sign them.
		/// </summary>
		public CertificateAuthority (Certificate caSigningCertificate) : this (caSigningCertificate.Issuer.Name)
		{
			_caSigningCertificate = caSigningCertificate;
		}
		
		protected virtual void OnSerialize (Serialization.SerializationWriter writer, object state)
		{
			writer.WritePositiveInteger (SerializationVersion);

			writer.WriteString (_name);
			writer.WriteSerializableAbstractObject (_privateKey);
			writer.WriteSerializableAbstractObject (_caSigningCertificate);
			writer.WriteSerializableAbstractObject (_publicKey);
		}

		protected virtual void OnDeserialize (Serialization.SerializationReader reader, object state)
		{
			SerializationVersion = reader.ReadPositiveInteger ();

			_name = reader.ReadString ();
			_privateKey = reader.ReadSerializableAbstractObject<PrivateKey> ();
			_caSigningCertificate = reader.ReadSerializableAbstractObject<Certificate> ();
			_publicKey = reader.ReadSerializableAbstractObject<PublicKey> ();
		}

		/// <summary>
		/// Writes the name and one public identity: the whole signing certificate including its
		/// signature if present, else the bare public key, else nothing more. The private key is
		/// never written.
		/// </summary>
		internal void WriteCertSigningData (System.IO.BinaryWriter writer)
		{
			writer.Write (_name);
			if (_caSigningCertificate != null)
			{
				_caSigningCertificate.WriteCertSigningData (writer, true);
			}
			else if (_publicKey != null)
			{
				_publicKey.WriteCertSigningData (writer);
			}
		}

		protected virtual int CurrentImplementationVersion
		{
			get
			{
				return 1;
			}
		}

		public string Name
		{
			get
			{
				return _name;
			}
		}

		public PrivateKey PrivateKey
		{
			get
			{
				return _privateKey;
			}
		}

		/// <summary>
		/// Priority is the private key's public half, then the signing certificate's key, then
		/// _publicKey.
		/// </summary>
		public PublicKey PublicKey
		{
			get
			{
				if (!object.ReferenceEquals (_privateKey, null))
				{
					return _privateKey.PublicKey;
				}
				else if (!object.ReferenceEquals (_caSigningCertificate, null))
				{
					return _caSigningCertificate.PublicKey;
				}
				return _publicKey;
			}
		}

		public Certificate CASigningCertificate
		{
			get
			{
				return _caSigningCertificate;
			}
		}

		/// <summary>
		/// With a private key the provider can sign; otherwise it holds only the public key and
		/// suits verification.
		/// </summary>
		private RSACryptoServiceProvider CreateAsymmetricAlgorithm ()
		{
			if (this.PrivateKey != null)
			{
				return this.PrivateKey.CreateAlgorithm ();
			}
			return this.PublicKey.CreateAlgorithm ();
		}

		/// <summary>
		/// Both checks are needed: the private key signs, and PublicOnly builds the issuer from the
		/// signing certificate. An authority from (name, algorithm) must call
		/// GenerateCASigningCertificate first.
		/// </summary>
		public Certificate CreateSignedCertificate (CertificateRequest request)
		{
			if (object.ReferenceEquals (this.PrivateKey, null))
			{
				throw new InvalidOperationException ("The certificate authority instance does not have a private key. The instance may not be used for signing certificates.");
			}
			if (object.ReferenceEquals (this.CASigningCertificate, null))
			{
				throw new InvalidOperationException ("The certificate authority instance does not have a signing certificate.");
			}
			Certificate cert = new Certificate (request, this.PublicOnly ());
			SignCertificate (cert);
			return cert;
		}

		/// <summary>
		/// HashAlgorithmName and the subclass hook run before hashing, so both are covered by the
		/// signature.
		/// </summary>
		private void SignCertificate (Certificate certificate)
		{
			certificate.HashAlgorithmName = "SHA1";
			OnPrepareCertificateForSigning (certificate);
			
			using (RSACryptoServiceProvider rsaAlg = CreateAsymmetricAlgorithm ())
			{
				RSAPKCS1SignatureFormatter formatter = new RSAPKCS1SignatureFormatter (rsaAlg);
				
				formatter.SetHashAlgorithm ("SHA1");
				SHA1CryptoServiceProvider hashAlgorithm = new SHA1CryptoServiceProvider ();

				certificate.SignedData = formatter.CreateSignature (hashAlgorithm.ComputeHash (certificate.GetSigningData()));
			}
		}

		protected virtual void OnPrepareCertificateForSigning (Certificate certificate)
		{
		}

		/// <summary>
		/// Self-signed: the issuer is a new authority with this name and public key but no signing
		/// certificate, so its signing data is the name plus key, and AbsoluteExpiration stops
		/// here. Any earlier signing certificate is replaced.
		/// </summary>
		public void GenerateCASigningCertificate (DateTime expirationDate)
		{
			CertificateRequest request = new CertificateRequest ();
			request.PublicKey = this.PublicKey;
			request.ExpirationDate = expirationDate;
			request.Subjects.Add (new KeySigningSubject (this));
			Certificate cert = new Certificate (request, new CertificateAuthority (Name, this.PublicKey));
			SignCertificate (cert);
			_caSigningCertificate = cert;
		}

		protected virtual HashAlgorithm GetHashAlgorithm ()
		{
			return new SHA1CryptoServiceProvider ();
		}

		/// <summary>
		/// Recomputes the SHA1 hash of the certificate's signing data and checks SignedData against
		/// this authority's key. The certificate's HashAlgorithmName is not consulted.
		/// </summary>
		public bool VerifyCertificate (Certificate certificate)
		{
			using (RSACryptoServiceProvider rsaAlg = CreateAsymmetricAlgorithm ())
			{
				RSAPKCS1SignatureDeformatter deformatter = new RSAPKCS1SignatureDeformatter (rsaAlg);
				
				deformatter.SetHashAlgorithm ("SHA1");
				SHA1CryptoServiceProvider hashAlgorithm = new SHA1CryptoServiceProvider ();
				return deformatter.VerifySignature (hashAlgorithm.ComputeHash (certificate.GetSigningData()), certificate.SignedData);
			}
		}

		/// <summary>
		/// The copy comes from the signing certificate alone, so the private key is dropped.
		/// </summary>
		public virtual CertificateAuthority PublicOnly ()
		{
			if (object.ReferenceEquals (this.CASigningCertificate, null))
			{
				throw new InvalidOperationException ("The certificate authority instance does not have a signing certificate.");
			}
			return new CertificateAuthority (CASigningCertificate);
		}

		public virtual bool Equals (CertificateAuthority otherCa)
		{
			if (otherCa == null)
			{
				return false;
			}
			// Names match ignoring case; keys and certificates use their own == operators, which
			// treat two nulls as equal.
			if (string.Equals (Name, otherCa.Name, StringComparison.OrdinalIgnoreCase) && 
			    this.PrivateKey == otherCa.PrivateKey &&
			    this.CASigningCertificate == otherCa.CASigningCertificate &&
			    this.PublicKey == otherCa.PublicKey)
			{
				return true;
			}
			return false;
		}

		public override bool Equals (object obj)
		{
			return (obj is CertificateAuthority && Equals ((CertificateAuthority) obj));
		}

		public override int GetHashCode ()
		{
			return PublicKey.GetHashCode ();
		}

		public override string ToString ()
		{
			return "{CA: " + Name + "}";
		}

		#region ISerializableEx Members

		/// <summary>
		/// Explicit interface members forward to the virtual hooks so subclasses can extend the
		/// format.
		/// </summary>
		void Dravimex.Coms.Serialization.ISerializableEx.Serialize (Dravimex.Coms.Serialization.SerializationWriter writer, object state)
		{
			OnSerialize (writer, state);
		}

		void Dravimex.Coms.Serialization.ISerializableEx.Deserialize (Dravimex.Coms.Serialization.SerializationReader reader, object state)
		{
			OnDeserialize (reader, state);
		}

		#endregion
	}
}
