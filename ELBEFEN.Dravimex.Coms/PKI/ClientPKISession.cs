using System;
using System.Linq;

namespace ELBEFEN.Dravimex.Coms.PKI
{
    /// <summary>
    /// A client of public key infrastructure. Assumes that the user is communicating with some process
    /// operating as a PKI server
    /// </summary>
    public class ClientPKISession
    {
        /// <summary>
        /// The session that the client is wrapping
        /// </summary>
        private PKISession _pkiSession;

        /// <summary>
        /// The certficiate to use for client authentication
        /// </summary>
        private SignedKeyPair _clientSignedKey;

        /// <summary>
        /// Creates an instance of the PKI client wrapping a generic session
        /// </summary>
        public ClientPKISession(PKISession session)
        {
            _pkiSession = session;
        }

        /// <summary>
        /// The PKI session that the client is wrapping
        /// </summary>
        public PKISession Session { get { return _pkiSession; } }

        /// <summary>
        /// The certificates that are trusted to verify the authenticity of the server
        /// </summary>
        public CertificateStore TrustedCertificates {
            get { return Session.TrustedCertificates; }
            set { Session.TrustedCertificates = value; }
        }

        /// <summary>
        /// The certificate & the corresponding private key to use for client authentication
        /// now -- if this is NULL then valid only if the server does not require client certificate.
        /// </summary>
        public SignedKeyPair ClientSignedKey { get { return _clientSignedKey; } set { _clientSignedKey = value; } }

        /// <summary>
        /// Returns the session key generated for the current session
        /// </summary>
        public SymmetricKey SessionKey { get { return Session.SessionKey; } }

        /// <summary>
        /// The certificate of the server
        /// </summary>
        public Certificate ServerCertificate { get { return Session.RemoteCertificate; } }

        public PKISession.CertificateValidationIssues ServerCertificateValidationIssues {
            get { return Session.RemoteCertificateValidationIssues; }
        }

        public CertificateSubject CoveredSessionSubject { get { return Session.CoveredSessionSubject; } }

        /// <summary>
        /// Clears the session parameters
        /// </summary>
        protected virtual void ClearSessionParameters()
        {
            Session.ClearSessionParameters();
        }


        /// <summary>
        /// Sets the session parameters
        /// </summary>
        protected virtual void SetSessionParameters(PKISession.SessionParameters parameters)
        {
            Session.SetSessionParameters(parameters);
        }

        /// <summary>
        /// Creates a session parameter instance for the session
        /// </summary>
        protected virtual PKISession.SessionParameters CreateSessionParameterInstance()
        {
            return new PKISession.SessionParameters();
        }

        /// <summary>
        /// Authenticate the server with the current session
        /// </summary>
        public void AuthenticateServer(CertificateSubject subjectToVerify)
        {
            ClearSessionParameters();

            //Create an instance of the session parameters
            PKISession.SessionParameters parameters = CreateSessionParameterInstance();
            parameters.SubjectToVerify = subjectToVerify;

            //Generate a client handshake message 1
            PKISession.ClientHandshakeMessage1 clientMessage1 = GenerateClientHandshakeMessage1(parameters);

            //Send the client message
            SendMessageToServer(clientMessage1);

            //Read the server handshake message 1 
            PKISession.ServerHandshakeMessage1 serverMessage1 = ReadMessageFromServer<PKISession.ServerHandshakeMessage1>();

            //Make sure we actually got the server handshake message
            if (serverMessage1 == null) {
                throw new ApplicationException("Invalid handshake message received from server.");
            }

            //Process the server message 1 -- we also return the client handshake message 2
            PKISession.ClientHandshakeMessage2 clientMessage2 = ProcessServerMessage1(clientMessage1, serverMessage1, parameters);

            //Send the second client handshake message
            SendMessageToServer(clientMessage2);

            //Wait for the server to respond with the server message 2
            PKISession.ServerHandshakeMessage2 serverMessage2 = ReadMessageFromServer<PKISession.ServerHandshakeMessage2>();

            if (serverMessage2 == null) {
                throw new ApplicationException("Invalid handshake message received from server.");
            }

            ProcessServerMessage2(clientMessage1, serverMessage1, clientMessage2, serverMessage2, parameters);

            //Set the session parameters
            SetSessionParameters(parameters);
        }


        /// <summary>
        /// Generates a client hanshake message 1
        /// </summary>
        protected virtual PKISession.ClientHandshakeMessage1 GenerateClientHandshakeMessage1(PKISession.SessionParameters parameters)
        {
            PKISession.ClientHandshakeMessage1 clientMessage1 = Session.CreateClientHandshakeMessage1Instance();
            clientMessage1.ClientRandomData = Session.GenerateRandomData();

            return clientMessage1;
        }

        /// <summary>
        /// Processes a server's handshake message 1 and returns a client handshake message 2
        /// </summary>
        protected virtual PKISession.ClientHandshakeMessage2 ProcessServerMessage1(PKISession.ClientHandshakeMessage1 clientMessage1, PKISession.ServerHandshakeMessage1 serverMessage1, PKISession.SessionParameters parameters)
        {
            //Retrieve the server certificate
            Certificate serverCert = serverMessage1.ServerCertificate;

            //Validate the certificate
            CertificateSubject coveredSubject;
            PKISession.CertificateValidationIssues certIssues = Session.ValidateCertificate(serverCert, parameters.SubjectToVerify,
                clientMessage1.ClientRandomData, serverMessage1.SignedRandomClientData, out coveredSubject);

            //Notify the session of issues with the cert
            if (certIssues != PKISession.CertificateValidationIssues.None) {
                Session.OnReportCertificateIssues(certIssues);
            }

            parameters.RemoteCertificate = serverCert;
            parameters.RemoteCertificateValidationIssues = certIssues;
            if (certIssues == PKISession.CertificateValidationIssues.None)
            {
                parameters.CoveredSubject = coveredSubject;
            }

            //Create a session key
            parameters.SessionKey = GenerateSymmetricKey();

            //Create a client message 2 to be sent back to the server
            PKISession.ClientHandshakeMessage2 clientMessage2 = Session.CreateClientHandshakeMessage2Instance();

            //Encrypt the session key with the server's public key
            clientMessage2.EncryptedSessionKey = Session.KeyExchangeEncrypt(serverCert.PublicKey, parameters.SessionKey.ToByteArray());

            //Set the message's certificate
            clientMessage2.ClientCertificate = GetClientCertificate();

            if (serverMessage1.ServerRequiresClientCertificate && clientMessage2.ClientCertificate == null)
            {
                throw new ApplicationException("A client certificate is required.");
            }

            //Sign the server's data with the private key of our certificate
            if (ClientSignedKey != null)
            {
                clientMessage2.SignedRandomServerData = Session.SignData(ClientSignedKey.PrivateKey, serverMessage1.ServerRandomData);
            }

            return clientMessage2;
        }

        /// <summary>
        /// Called by the client to process the server message 2
        /// </summary>
        protected virtual void ProcessServerMessage2(PKISession.ClientHandshakeMessage1 clientMessage1,
            PKISession.ServerHandshakeMessage1 serverMessage1, PKISession.ClientHandshakeMessage2 clientMessage2,
            PKISession.ServerHandshakeMessage2 serverMessage2, PKISession.SessionParameters parameters)
        {
        }

        /// <summary>
        /// Returns the client's certificate that was specified in the client signed key
        /// </summary>
        protected virtual Certificate GetClientCertificate()
        {
            if (ClientSignedKey != null)
                return ClientSignedKey.Certificate;

            return null;
        }

        /// <summary>
        /// Sends a message to the server through the session
        /// </summary>
        protected virtual void SendMessageToServer(PKISession.PKISessionMessage message)
        {
            Session.SendMessageToOtherParty(message);
        }

        /// <summary>
        /// Reads a server message through the session
        /// </summary>
        protected virtual PKISession.PKISessionMessage ReadMessageFromServer()
        {
            return Session.ReadMessageFromOtherParty();
        }

        protected T ReadMessageFromServer<T>() where T : PKISession.PKISessionMessage
        {
            return ReadMessageFromServer() as T;
        }

        /// <summary>
        /// The size of the symmetric key
        /// </summary>
        protected virtual int SymmetricKeySize { get { return 128; } }

        /// <summary>
        /// The algorithm in which the symmetric key should be used for its encryption
        /// </summary>
        protected virtual SymmetricAlgorithms SessionEncryptionAlgorithm { get { return SymmetricAlgorithms.AES; } }

        /// <summary>
        /// Generates a symmetric key for use in the session
        /// </summary>
        protected virtual SymmetricKey GenerateSymmetricKey()
        {
            return new SymmetricKey(SessionEncryptionAlgorithm, SymmetricKeySize);
        }
    }
}
