/*
 * Binds a public key, an issuing authority, issue and expiry times and a set of subjects, and
 * carries a signature in SignedData. A certificate is built only from a CertificateRequest plus an
 * issuer; the issuing CertificateAuthority then fills HashAlgorithmName and SignedData by signing
 * the bytes from GetSigningData. There are two encodings. The versioned ISerializableEx form is
 * used by ToByteArray and FromByteArray. The BinaryWriter form from WriteCertSigningData feeds
 * signing and verification.
 */
using System;
using System.IO;
using System.Security.Cryptography;
using ELBEFEN.Dravimex.Coms;

namespace ELBEFEN.Dravimex.Coms.PKI
{
	public class Certificate : Serialization.ISerializableEx
	{
		/// <summary>
		/// Set by the constructor and overwritten by OnDeserialize, so a deserialized certificate
		/// reports the version it was stored with, not CurrentImplementationVersion.
		/// </summary>
		protected int SerializationVersion;

		public static bool operator == (Certificate cert1, Certificate cert2)
		{
			if (object.ReferenceEquals (cert1, null) && object.ReferenceEquals (cert2, null))
			{
				// Both objects are null; they're equal
				return true;
			}
			if (object.ReferenceEquals (cert1, null) || object.ReferenceEquals (cert2, null))
			{
				return false;
			}
			// Both sides are non-null here, so Equals(Certificate) can dereference its argument
			// without another check.
			return cert1.Equals (cert2);
		}
	
		public static bool operator != (Certificate cert1, Certificate cert2)
		{
			return !(cert1 == cert2);
		}

		public PublicKey PublicKey;
		public CertificateAuthority Issuer;
		public DateTime DateIssued;
		public DateTime ExpirationDate;
		public CertificateSubjectCollection Subjects = new CertificateSubjectCollection ();
		public string HashAlgorithmName;
		public byte[] SignedData;

		/// <summary>
		/// HashAlgorithmName and SignedData stay null until an authority signs the certificate. The
		/// request's subjects replace the empty collection made by the field initializer.
		/// </summary>
		private Certificate (CertificateRequest request)
		{
			SerializationVersion = CurrentImplementationVersion;

			PublicKey = request.PublicKey;
			DateIssued = DateTime.UtcNow;
			ExpirationDate = request.ExpirationDate.ToUniversalTime ();
			Subjects = request.Subjects;
		}

		public Certificate (CertificateRequest request, CertificateAuthority issuer) : this (request)
		{
			Issuer = issuer;
		}

		/// <summary>
		/// Field order must match OnDeserialize exactly. Subjects go out as a count followed by
		/// each item, so a null collection is written as count 0 and reads back as an empty
		/// collection.
		/// </summary>
		protected virtual void OnSerialize (Serialization.SerializationWriter writer, object state)
		{
			writer.WritePositiveInteger (SerializationVersion);

			writer.WriteSerializableAbstractObject (PublicKey);
			writer.WriteSerializableAbstractObject (Issuer);
			writer.WriteLong (DateIssued.ToBinary ());
			writer.WriteLong (ExpirationDate.ToBinary ());
			if (Subjects == null)
			{
				writer.WritePositiveInteger (0);
			}
			else
			{
				writer.WritePositiveInteger (Subjects.Count);
				foreach (CertificateSubject subject in Subjects)
				{
					writer.WriteSerializableAbstractObject (subject);
				}
			}
			writer.WriteString (HashAlgorithmName);
			writer.WriteByteArray (SignedData);
		}

		protected virtual void OnDeserialize (Serialization.SerializationReader reader, object state)
		{
			SerializationVersion = reader.ReadPositiveInteger ();

			PublicKey = reader.ReadSerializableAbstractObject<PublicKey> ();
			Issuer = reader.ReadSerializableAbstractObject<CertificateAuthority> ();
			// FromBinary restores the Kind saved by ToBinary, so the UTC times set by the
			// constructor come back as UTC.
			DateIssued = DateTime.FromBinary (reader.ReadLong ());
			ExpirationDate = DateTime.FromBinary (reader.ReadLong ());

			int subjectCount = reader.ReadPositiveInteger ();
			Subjects = new CertificateSubjectCollection (subjectCount);
			for (int i = 0; i < subjectCount; i++)
			{
				Subjects.Add (reader.ReadSerializableAbstractObject<CertificateSubject> ());
			}
			HashAlgorithmName = reader.ReadString ();
			SignedData = reader.ReadByteArray ();
		}
		
		/// <summary>
		/// Produces the bytes a signature covers. GetSigningData passes false, since a signature
		/// cannot cover itself. CertificateAuthority passes true when embedding its own signing
		/// certificate, so the issuer's signature becomes part of every certificate it signs.
		/// HashAlgorithmName comes before the subjects here, unlike in OnSerialize. PublicKey and
		/// Issuer must be non-null.
		/// </summary>
		internal void WriteCertSigningData (BinaryWriter writer, bool includeSignedData)
		{
			PublicKey.WriteCertSigningData (writer);
			Issuer.WriteCertSigningData (writer);
			writer.Write (DateIssued.ToBinary ());
			writer.Write (ExpirationDate.ToBinary ());
			writer.Write (HashAlgorithmName);
			if (Subjects == null)
			{
				writer.Write (0);
			}
			else
			{
				writer.Write (Subjects.Count);
				foreach (CertificateSubject subject in Subjects)
				{
					subject.WriteCertSigningData (writer);
				}
			}
			if (includeSignedData)
			{
				// BinaryWriter.Write(byte[]) writes the raw bytes with no length prefix.
				writer.Write (SignedData);
			}
		}

		protected virtual int CurrentImplementationVersion
		{
			get
			{
				return 1;
			}
		}

		/// <summary>
		/// SignedData is excluded, so the result is the same before and after signing, and signer
		/// and verifier hash identical input.
		/// </summary>
		internal byte[] GetSigningData ()
		{
			MemoryStream ms = new MemoryStream ();
			BinaryWriter writer = new BinaryWriter (ms);
			WriteCertSigningData (writer, false);
			writer.Flush ();
			return ms.ToArray ();
		}

		/// <summary>
		/// Subjects are matched with Covers, not item by item, and HashAlgorithmName is not
		/// compared. otherCert must be non-null.
		/// </summary>
		public virtual bool Equals (Certificate otherCert)
		{
			if (this.PublicKey == otherCert.PublicKey && 
			    this.Issuer == otherCert.Issuer &&
				this.DateIssued == otherCert.DateIssued &&
				this.ExpirationDate == otherCert.ExpirationDate &&
				Utils.ArraysEqual (SignedData, otherCert.SignedData) &&
				this.Subjects.Covers (otherCert.Subjects))
			{
				return true;
			}
			return false;
		}

		public override bool Equals (object obj)
		{
			return (obj is Certificate && Equals ((Certificate) obj));
		}

		public override int GetHashCode ()
		{
			return PublicKey.GetHashCode ();
		}

		/// <summary>
		/// Takes the earlier of this expiry and the issuer signing certificate's own
		/// AbsoluteExpiration, recursing up the chain. For example, ten years here against five for
		/// the issuer gives five. An issuer with no signing certificate counts as DateTime.MaxValue
		/// and ends the recursion.
		/// </summary>
		public DateTime AbsoluteExpiration
		{
			get
			{
				DateTime thisExpiration = ExpirationDate;
				DateTime issuerExpiration = DateTime.MaxValue;
				if (Issuer != null && Issuer.CASigningCertificate != null)
				{
					issuerExpiration = Issuer.CASigningCertificate.AbsoluteExpiration;
				}
				if (issuerExpiration < thisExpiration)
				{
					return issuerExpiration;
				}
				return thisExpiration;
			}
		}

		/// <summary>
		/// True as soon as any subject covers the argument; an empty collection gives false.
		/// </summary>
		public bool Covers (CertificateSubject verifyCertificate)
		{
			foreach (CertificateSubject subject in this.Subjects)
			{
				if (subject.Covers (verifyCertificate))
				{
					return true;
				}
			}
			return false;
		}

		#region ISerializableEx Members

		void Serialization.ISerializableEx.Serialize (Serialization.SerializationWriter writer, object state)
		{
			OnSerialize (writer, state);
		}

		void Serialization.ISerializableEx.Deserialize (Serialization.SerializationReader reader, object state)
		{
			OnDeserialize (reader, state);
		}

		#endregion

		public static Certificate FromByteArray(byte[] data)
		{
			Serialization.BinarySerialization.BinaryReader reader = new Serialization.BinarySerialization.BinaryReader (data);
			return reader.ReadSerializableAbstractObject<Certificate> ();
		}

		/// <summary>
		/// Goes through ISerializableEx.Serialize and OnSerialize; FromByteArray reverses it.
		/// </summary>
		public byte[] ToByteArray ()
		{
			MemoryStream stream = new MemoryStream ();
			Serialization.BinarySerialization.BinaryWriter writer = new Serialization.BinarySerialization.BinaryWriter (stream);
			writer.WriteSerializableAbstractObject (this);
			return stream.ToArray ();
		}
	}
}
