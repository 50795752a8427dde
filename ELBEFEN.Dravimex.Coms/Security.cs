/*
 * Builds a temporary server certificate with a fresh RSA key, signs it with that same key and
 * returns it with the private key through a password-protected PKCS#12 blob. Also has helpers that
 * parse a certificate's DER with Mono's ASN1 reader to pull out its first element and the bytes of
 * its first bit string.
 */
using System;
using System.Collections;
using System.Net.Sockets;
using System.Text;
using System.Security.Cryptography.X509Certificates;
using System.IO;
using System.Security.Cryptography;
using Mono.Security.Cryptography;

namespace ELBEFEN.Dravimex.Coms
{
	public static class Security
	{
		internal static bool VerifyCertificate(X509Certificate2 certificate) {
			return false;
		}

		private static byte[] GetCertificateData(X509Certificate2 certificate) {
			System.Security.Cryptography.X509Certificates.X509Certificate2 xCert;
			xCert = new System.Security.Cryptography.X509Certificates.X509Certificate2(certificate.RawData);
			Mono.Security.ASN1 asn = new Mono.Security.ASN1(xCert.RawData);
			return asn[0].GetBytes();
		}

		private static byte[] GetCertificateSignature(X509Certificate2 certificate) {
			System.Security.Cryptography.X509Certificates.X509Certificate2 xCert;
			xCert = new System.Security.Cryptography.X509Certificates.X509Certificate2(certificate.RawData);
			Mono.Security.ASN1 asn = new Mono.Security.ASN1(xCert.RawData);
			byte[] bitStr = null;
			// search for the certificate bit string
			for (int i = 0; i < asn.Count; i++)
			{
				byte tag = (byte)asn[i].Tag;

				// certificate
				if ((tag & 0x1f) == 0x03)
				{
					bitStr = asn[i].Value;
					byte[] aSigData = new byte[bitStr.Length - 1];
					Buffer.BlockCopy(bitStr, 1, aSigData, 0, bitStr.Length - 1);
					return aSigData;
				}
			}
			return null;
		}

		internal static int TempSSLCertValidityDays
		{
			get { return 60; }
		}

		internal static X509Certificate2 GenerateTempSSLCertificate() {
			Mono.Security.X509.X509CertificateBuilder x = new Mono.Security.X509.X509CertificateBuilder();
			x.SerialNumber = Guid.NewGuid().ToByteArray();
			x.IssuerName = "CN=" + "ELBEFEN Encryption Only Root Agency";
			DateTime dt = DateTime.UtcNow;
			// Backdating a day lets peers whose clocks run slightly behind accept it; with 60
			// validity days the window spans 61 days.
			x.NotBefore = dt.AddDays(-1);
			x.NotAfter = dt.AddDays(TempSSLCertValidityDays);
			x.SubjectName = "CN=" + "ELBEFEN-Radix-Server";
			// Disposing the key afterwards is fine because the PKCS#12 bytes already carry it into
			// the returned certificate.
			using (RSA key = RSA.Create())
			{
				x.SubjectPublicKey = key;
				RSA privateKey = key;
				x.Hash = "SHA1";
				byte[] cert = x.Sign(privateKey);
				// generate password
				RNGCryptoServiceProvider rng = new RNGCryptoServiceProvider();
				// Twelve bytes encode to 16 Base64 characters with no padding; the password only
				// serves to reopen the PKCS#12 blob on the return line and is not kept.
				byte[] passbytes = new byte[12];
				rng.GetNonZeroBytes(passbytes);
				string password = Convert.ToBase64String(passbytes);
				// encode it into it's string form
				Mono.Security.X509.PKCS12 pkcs12 = new Mono.Security.X509.PKCS12();
				pkcs12.Password = password;
				ArrayList list = new ArrayList();
				list.Add(new byte[4] { 1, 0, 0, 0 }); // mscapi stuff...
				Hashtable attributes = new Hashtable(1);
				// key id is hard coded to "1.2.840.113549.1.9.21" for PKCS#8 Shrouded Key processing
				attributes.Add("1.2.840.113549.1.9.21", list);
				pkcs12.AddCertificate(new Mono.Security.X509.X509Certificate(cert), attributes);
				pkcs12.AddPkcs8ShroudedKeyBag(key, attributes);
				return new X509Certificate2(pkcs12.GetBytes(), password);
			}
		}
	}
}
