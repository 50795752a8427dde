using System;
using System.Linq;
using System.Text;
using ELBEFEN.Dravimex.Coms.Serialization;

namespace ELBEFEN.Dravimex.Coms.PKI
{
    /// <summary>
    /// A PublicKeyInfrastructure session that can do secure communications using the various
    /// interchangeable mediums.
    /// </summary>
    public abstract class PKISession
    {
        /// <summary>
        /// The certificates that were trusted
        /// </summary>
        private CertificateStore _trustedCerts;

        /// <summary>
        /// The session key established by the session
        /// </summary>
        private SymmetricKey _sessionKey;

        /// <summary>
        /// The certificate of the remote party
        /// </summary>
        private Certificate _remoteCertificate;

        private CertificateValidationIssues _remoteCertIssues;
        private CertificateSubject _coveredSessionSubject;

        /// <summary>
        /// Sends a handshake message to the other party of the session
        /// </summary>
        public abstract void SendMessageToOtherParty(PKISessionMessage message);

        /// <summary>
        /// Reads a handshake message from the other party of the session
        /// </summary>
        public abstract PKISessionMessage ReadMessageFromOtherParty();

        /// <summary>
        /// Returns certificates that are considered trustworthy. 
        /// </summary>
        public CertificateStore TrustedCertificates
        {
            get {
                if (_trustedCerts == null) {
                    _trustedCerts = new CertificateStore();
                }
                return _trustedCerts;
            }
            set { _trustedCerts = value; }
        }

        /// <summary>
        /// Returns the session key created for the current session
        /// </summary>
        public SymmetricKey SessionKey { get { return _sessionKey; } }

        /// <summary>
        /// Returns the certificate of the remote party
        /// </summary>
        public Certificate RemoteCertificate { get { return _remoteCertificate; } }

        /// <summary>
        /// The validation result of the remote certificate
        /// </summary>
        public CertificateValidationIssues RemoteCertificateValidationIssues { get { return _remoteCertIssues; } }

        public CertificateSubject CoveredSessionSubject { get { return _coveredSessionSubject; } }

        public virtual void ClearSessionParameters()
        {
            _sessionKey = null;
        }


        /// <summary>
        /// Used internally to set session specific configuration variables 
        /// </summary>
        public void SetSessionParameters(SessionParameters parameters)
        {
            _sessionKey = parameters.SessionKey;
            _remoteCertificate = parameters.RemoteCertificate;
            _remoteCertIssues = parameters.RemoteCertificateValidationIssues;
            _coveredSessionSubject = parameters.CoveredSubject;
        }

        /// <summary>
        /// Generates some random data to be used in session negotiation
        /// </summary>
        public virtual byte[] GenerateRandomData()
        {
            byte[] data = new byte[32];
            System.Security.Cryptography.RNGCryptoServiceProvider rng = new System.Security.Cryptography.RNGCryptoServiceProvider();
            rng.GetBytes(data);

            byte[] timeData = BitConverter.GetBytes(DateTime.UtcNow.ToBinary());
            for (int i = 0; i < 4; i++)
            {
                data[i] = timeData[i];
            }

            return data;
        }

        /// <summary>
        /// Returns an instance of the hash algorithm to be used in various PKI operations.
        /// </summary>
        protected virtual System.Security.Cryptography.HashAlgorithm GetHashAlgorithm()
        {
            return new System.Security.Cryptography.SHA1CryptoServiceProvider();
        }

        public CertificateValidationIssues ValidateCertificate(Certificate certificate)
        {
            return ValidateCertificate(certificate, null, null);
        }

        public CertificateValidationIssues ValidateCertificate(Certificate certificate, byte[] dataToVerify, byte[] signedDataToVerify)
        {
            CertificateSubject coveredSubject;
            return ValidateCertificate(certificate, null, dataToVerify, signedDataToVerify, out coveredSubject);
        }

        public CertificateValidationIssues ValidateCertificate(Certificate certificate, CertificateSubject subjectToVerify)
        {
            CertificateSubject coveredSubject;
            return ValidateCertificate(certificate, subjectToVerify, out coveredSubject);
        }

        public CertificateValidationIssues ValidateCertificate(Certificate certificate, CertificateSubject subjectToVerify, out CertificateSubject coveredSubject)
        {
            return ValidateCertificate(certificate, subjectToVerify, null, null, out coveredSubject);
        }

        public virtual CertificateValidationIssues ValidateCertificate(Certificate certificate, 
            CertificateSubject subjectToVerify, byte[] dataToVerify, byte[] signedDataToVerify, out CertificateSubject coveredSubject)
        {
            CertificateValidationIssues issues = CertificateValidationIssues.None;
            if (DateTime.UtcNow >= certificate.ExpirationDate)
            {
                issues |= CertificateValidationIssues.Expired;
            }

            if (!IsTrustedCertificate(certificate))
            {
                //Verify that the issuing CA is legitimate and its certificate is not expired
                CertificateAuthority issuingCA = certificate.Issuer;

                //If the CA has no signing certificate, or its signing certificate is this
                //  same untrusted certificate, then we don't trust it
                if (issuingCA.CASigningCertificate == null || issuingCA.CASigningCertificate.Equals(certificate))
                {
                    issues |= CertificateValidationIssues.IssuerNotTrusted;
                }
                else
                {
                    CertificateValidationIssues results = ValidateCertificate(issuingCA.CASigningCertificate,
                        new KeySigningSubject(issuingCA.CASigningCertificate.Issuer));

                    //If the only issue with the CA's certificate is its expiration
                    //  then the issuer's certificate is flagged as expired
                    if (results == CertificateValidationIssues.Expired)
                    {
                        issues |= CertificateValidationIssues.IssuerCertificateExpired;
                    }
                    //Any other issue with the CA's certificate means
                    //  we have no way of verifying the CA's certificate and we cant trust the issuer
                    else if (results != CertificateValidationIssues.None)
                    {
                        issues |= CertificateValidationIssues.IssuerNotTrusted;
                    }

                    issuingCA = new CertificateAuthority(issuingCA.CASigningCertificate);
                }

                if (!issuingCA.VerifyCertificate(certificate))
                {
                    issues |= CertificateValidationIssues.InvalidCertificateSignature;
                }
            }


            //Now that the certificate has been verified to be valid
            // make sure it covers the subject to verify

            coveredSubject = null;
            if (subjectToVerify != null)
            {
                bool covers = false;

                foreach (CertificateSubject subject in certificate.Subjects)
                {
                    if (subject.Covers(subjectToVerify))
                    {
                        coveredSubject = subject;
                        covers = true;
                        break;
                    }
                }

                //If the subject did not cover the session then we are not authorized
                if (!covers)
                {
                    issues |= CertificateValidationIssues.CertificateSubjectNotCovered;
                }
            }

            //Now verify that the signed data matches the certificate
            if (dataToVerify != null)
            {
                if (signedDataToVerify == null)
                {
                    issues |= CertificateValidationIssues.InvalidSignedData;
                }
                else if (!VerifySignedData(certificate.PublicKey, dataToVerify, signedDataToVerify))
                {
                    //Invalid signature
                    issues |= CertificateValidationIssues.InvalidSignedData;
                }
            }

            return issues;
        }

        public virtual void OnReportCertificateIssues(CertificateValidationIssues validationIssues)
        {
            if (validationIssues != CertificateValidationIssues.None)
            {
                StringBuilder exceptionMessage = new StringBuilder();
                exceptionMessage.AppendLine("The following issues were found with the certificate:");

                if ((validationIssues & CertificateValidationIssues.Expired) == CertificateValidationIssues.Expired)
                {
                    exceptionMessage.AppendLine("-The certificate is expired.");
                }

                if ((validationIssues & CertificateValidationIssues.IssuerNotTrusted) == CertificateValidationIssues.IssuerNotTrusted)
                {
                    exceptionMessage.AppendLine("-The certificate's issuer is not trusted.");
                }

                if ((validationIssues & CertificateValidationIssues.IssuerCertificateExpired) == CertificateValidationIssues.IssuerCertificateExpired)
                {
                    exceptionMessage.AppendLine("-The certificate issuer's certificate is expired.");
                }

                if ((validationIssues & CertificateValidationIssues.InvalidCertificateSignature) == CertificateValidationIssues.InvalidCertificateSignature)
                {
                    exceptionMessage.AppendLine("-The certificate's signature was invalid. The certificate may be fraudulent.");
                }

                if ((validationIssues & CertificateValidationIssues.CertificateSubjectNotCovered) == CertificateValidationIssues.CertificateSubjectNotCovered)
                {
                    exceptionMessage.AppendLine("-The certificate does not cover the requested subject. The certificate does not apply towards the current operation.");
                }

                if ((validationIssues & CertificateValidationIssues.InvalidSignedData) == CertificateValidationIssues.InvalidSignedData)
                {
                    exceptionMessage.AppendLine("The random data was not signed correctly by the certificate. The remote party could not be authenticated.");
                }

                throw new ApplicationException(exceptionMessage.ToString());
            }
        }

        /// <summary>
        /// Returns if the certificate was trusted
        /// </summary>
        public virtual bool IsTrustedCertificate(Certificate certificate)
        {
            return _trustedCerts != null && _trustedCerts.Contains(certificate);
        }

        /// <summary>
        /// Signs some data with a digital certificate's private key
        /// </summary>
        public virtual byte[] SignData(PrivateKey signingKey, byte[] data)
        {
            using (System.Security.Cryptography.RSACryptoServiceProvider provider = signingKey.CreateAlgorithm())
            {
                System.Security.Cryptography.RSAPKCS1SignatureFormatter signingFormatter =
                    new System.Security.Cryptography.RSAPKCS1SignatureFormatter(provider);
                signingFormatter.SetHashAlgorithm("SHA1");

                System.Security.Cryptography.SHA1CryptoServiceProvider hash = new System.Security.Cryptography.SHA1CryptoServiceProvider();

                return signingFormatter.CreateSignature(hash.ComputeHash(data));
            }
        }

        /// <summary>
        /// Verifies the signature of data with a public key
        /// </summary>
        public virtual bool VerifySignedData(PublicKey signingKey, byte[] originalData, byte[] signedData)
        {
            using (System.Security.Cryptography.RSACryptoServiceProvider provider = signingKey.CreateAlgorithm())
            {
                System.Security.Cryptography.RSAPKCS1SignatureDeformatter signatureDeformatter =
                    new System.Security.Cryptography.RSAPKCS1SignatureDeformatter(provider);
                signatureDeformatter.SetHashAlgorithm("SHA1");

                System.Security.Cryptography.SHA1CryptoServiceProvider hash = new System.Security.Cryptography.SHA1CryptoServiceProvider();

                return signatureDeformatter.VerifySignature(hash.ComputeHash(originalData), signedData);
            }
        }

        /// <summary>
        /// Encrypts some data with the public key which can later be
        /// unencrypted with the private key
        /// </summary>
        public virtual byte[] KeyExchangeEncrypt(PublicKey key, byte[] data)
        {
            using (System.Security.Cryptography.RSACryptoServiceProvider provider = key.CreateAlgorithm())
            {
                if (UseOAEPPadding)
                {
                    System.Security.Cryptography.RSAOAEPKeyExchangeFormatter oaepExchange = new System.Security.Cryptography.RSAOAEPKeyExchangeFormatter(provider);

                    return oaepExchange.CreateKeyExchange(data);
                }

                System.Security.Cryptography.RSAPKCS1KeyExchangeFormatter exchange = new System.Security.Cryptography.RSAPKCS1KeyExchangeFormatter(provider);

                return exchange.CreateKeyExchange(data);
            }
        }

        /// <summary>
        /// Decrypts data using the provided private key
        /// </summary>
        public virtual byte[] KeyExchangeDecrypt(PrivateKey key, byte[] encryptedData)
        {
            using (System.Security.Cryptography.RSACryptoServiceProvider provider = key.CreateAlgorithm())
            {
                if (UseOAEPPadding)
                {
                    System.Security.Cryptography.RSAOAEPKeyExchangeDeformatter oaepExchange = new System.Security.Cryptography.RSAOAEPKeyExchangeDeformatter(provider);

                    return oaepExchange.DecryptKeyExchange(encryptedData);
                }

                System.Security.Cryptography.RSAPKCS1KeyExchangeDeformatter exchange = new System.Security.Cryptography.RSAPKCS1KeyExchangeDeformatter(provider);

                return exchange.DecryptKeyExchange(encryptedData);
            }
        }

        private bool _useOAEPPadding = true;
        public bool UseOAEPPadding
        {
            get { return _useOAEPPadding; }
            set { _useOAEPPadding = value; }
        }


        /// <summary>
        /// Returns an instance of a server handshake message 1
        /// </summary>
        public virtual ServerHandshakeMessage1 CreateServerHandshakeMessage1Instance() { return new ServerHandshakeMessage1(); }

        /// <summary>
        /// Returns an instance of a server handshake message 2
        /// </summary>
        public virtual ServerHandshakeMessage2 CreateServerHandshakeMessage2Instance() { return new ServerHandshakeMessage2(); }

        /// <summary>
        /// Returns an instance of a client handshake message 1
        /// </summary>
        public virtual ClientHandshakeMessage1 CreateClientHandshakeMessage1Instance() { return new ClientHandshakeMessage1(); }

        /// <summary>
        /// Returns an instance of a client handshake message 2
        /// </summary>
        public virtual ClientHandshakeMessage2 CreateClientHandshakeMessage2Instance() { return new ClientHandshakeMessage2(); }

        public class SessionParameters
        {
            public CertificateSubject SubjectToVerify; 
            public SymmetricKey SessionKey;
            public Certificate RemoteCertificate;
            public CertificateValidationIssues RemoteCertificateValidationIssues;
            public CertificateSubject CoveredSubject;
        }

        public abstract class PKISessionMessage : ISerializableEx
        {
            #region ISerializableEx Members

            protected virtual void OnSerialize(SerializationWriter writer, object state)
            {

            }

            protected virtual void OnDeserialize(SerializationReader reader, object state)
            {

            }

            void ISerializableEx.Serialize(SerializationWriter writer, object state)
            {
                OnSerialize(writer, state);
            }

            void ISerializableEx.Deserialize(SerializationReader reader, object state)
            {
                OnDeserialize(reader, state);
            }

            #endregion
        }

        public class ServerHandshakeMessage1 : PKISessionMessage
        {
            /// <summary>
            /// The server's certificate
            /// </summary>
            public Certificate ServerCertificate;

            /// <summary>
            /// The client's random data signed by the server using the private key
            /// of the server's certificate
            /// </summary>
            public byte[] SignedRandomClientData;

            /// <summary>
            /// Whether or not this server requires a client signed certificate
            /// </summary>
            public bool ServerRequiresClientCertificate;

            /// <summary>
            /// The server's randomly generated data
            /// </summary>
            public byte[] ServerRandomData;

            protected override void OnSerialize(SerializationWriter writer, object state)
            {
                writer.WriteSerializableAbstractObject(ServerCertificate);
                writer.WriteByteArray(SignedRandomClientData);
                writer.WriteBoolean(ServerRequiresClientCertificate);
                writer.WriteByteArray(ServerRandomData);
            }

            protected override void OnDeserialize(SerializationReader reader, object state)
            {
                ServerCertificate = reader.ReadSerializableAbstractObject<Certificate>();
                SignedRandomClientData = reader.ReadByteArray();
                ServerRequiresClientCertificate = reader.ReadBoolean();
                ServerRandomData = reader.ReadByteArray();
            }
        }

        public class ServerHandshakeMessage2 : PKISessionMessage
        {
        }

        public class ClientHandshakeMessage1 : PKISessionMessage
        {
            /// <summary>
            /// The client's random data
            /// </summary>
            public byte[] ClientRandomData;

            protected override void OnSerialize(SerializationWriter writer, object state)
            {
                writer.WriteByteArray(ClientRandomData);
            }

            protected override void OnDeserialize(SerializationReader reader, object state)
            {
                ClientRandomData = reader.ReadByteArray();
            }
        }

        public class ClientHandshakeMessage2 : PKISessionMessage
        {
            /// <summary>
            /// The client session key encrypted with the server's certificate
            /// </summary>
            public byte[] EncryptedSessionKey;

            /// <summary>
            /// The client's certificate
            ///     NOTE: this will be NULL if the user did not specify a
            ///             client cert -- HOWEVER -- the server can still requrie
            ///             a client cert.
            /// </summary>
            public Certificate ClientCertificate;

            /// <summary>
            /// The server's random data signed by the client using a 
            /// private key from the client's certificate
            /// </summary>
            public byte[] SignedRandomServerData;

            protected override void OnSerialize(SerializationWriter writer, object state)
            {
                writer.WriteSerializableAbstractObject(ClientCertificate);
                writer.WriteByteArray(SignedRandomServerData);
                writer.WriteByteArray(EncryptedSessionKey);
            }

            protected override void OnDeserialize(SerializationReader reader, object state)
            {
                ClientCertificate = reader.ReadSerializableAbstractObject<Certificate>();
                SignedRandomServerData = reader.ReadByteArray();
                EncryptedSessionKey = reader.ReadByteArray();
            }
        }

        [Flags]
        public enum CertificateValidationIssues : int {
            None    = 0,

            /// <summary>
            /// Date of validation is after the certificate expiration
            /// </summary>
            Expired = 1 << 0,

            /// <summary>
            /// The issuing CA is not trusted
            /// </summary>
            IssuerNotTrusted = 1 << 1,

            /// <summary>
            /// The certificate of the issuing CA is expired
            /// </summary>
            IssuerCertificateExpired = 1 << 2,

            /// <summary>
            /// It was determined the certificate tha the certificate's signature
            /// is invalid -- IE: tampered with. Hence the certificate is considered fraudulent
            /// </summary>
            InvalidCertificateSignature = 1 << 3,

            CertificateSubjectNotCovered = 1 << 4,
            
            InvalidSignedData = 1 << 5,

            NotValidated = 1 << 14
        }
    }
}
