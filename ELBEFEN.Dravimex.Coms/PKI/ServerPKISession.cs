using System;
using System.Linq;

namespace ELBEFEN.Dravimex.Coms.PKI
{
    public class ServerPKISession
    {
        /// <summary>
        /// The session the server is wrapping
        /// </summary>
        private PKISession _pkiSession;

        /// <summary>
        /// The private key and corresponding certificate the server should use
        /// when speaking to the client
        /// </summary>
        private SignedKeyPair _serverSignedKey;

        /// <summary>
        /// Whether or not the server requires the client to sign its certificate
        /// </summary>
        private bool _requireClientCert;

        /// <summary>
        /// Even though the client is not required to sign a certificate -- if he does
        /// sign a cert then should we still attempt to validate it ??
        /// </summary>
        private bool _validateClientCertWhenNotReq;

        /// <summary>
        /// Creates an instance of the PKI server wrapping a generic session
        /// </summary>
        public ServerPKISession(PKISession session)
        {
            _pkiSession = session;
        }

        /// <summary>
        /// The PKI session that the server is wrapping
        /// </summary>
        public PKISession Session { get { return _pkiSession; } }

        /// <summary>
        /// The certificates that are trusted to verify the authenticity of the client
        /// </summary>
        public CertificateStore TrustedCertificates {
            get { return Session.TrustedCertificates; }
            set { Session.TrustedCertificates = value; }
        }

        /// <summary>
        /// Returns the session key generated for the current session
        /// </summary>
        public SymmetricKey SessionKey { get { return Session.SessionKey; } }

        /// <summary>
        /// The certificate and private key corresponding to the certificate that
        /// the server should use when authenticating with the client. 
        /// </summary>
        public SignedKeyPair ServerSignedKey { get { return _serverSignedKey; } set { _serverSignedKey = value; } }

        /// <summary>
        /// Whether or not this server requires the client to sign its certificate with a signing certificate
        /// </summary>
        public bool RequireClientCertificate { get { return _requireClientCert; } set { _requireClientCert = value; } }

        /// <summary>
        /// Regardless of whether or not the client signs its certificate should the servers attempt to validate ?
        /// </summary>
        public bool ValidateClientCertificateWhenNotRequired { get { return _validateClientCertWhenNotReq; } set { _validateClientCertWhenNotReq = value; } }

        /// <summary>
        /// The client's certificate -- if the client did not sign a certificate then this will be null !!
        /// </summary>
        public Certificate ClientCertificate { get { return Session.RemoteCertificate; } }

        /// <summary>
        /// The result of validating the certificate. This will be set to none if the client did not sign a cert or validation
        /// did not occur.
        /// </summary>
        public PKISession.CertificateValidationIssues ClientCertificateValidationIssues {
            get { return Session.RemoteCertificateValidationIssues; }
        }

        /// <summary>
        /// Subject that the session is covering
        /// </summary>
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
        /// Authenticate the client with the current session
        /// </summary>
        public void AuthenticateClient(CertificateSubject subjectToVerify)
        {
            ClearSessionParameters();

            //Create an instance of the session parameters
            PKISession.SessionParameters parameters = CreateSessionParameterInstance();
            parameters.SubjectToVerify = subjectToVerify;

            //Read the client handshake message 1
            PKISession.ClientHandshakeMessage1 clientMessage1 = ReadMessageFromClient<PKISession.ClientHandshakeMessage1>();
            if (clientMessage1 == null)
            {
                throw new ApplicationException("Invalid handshake message received from client.");
            }

            //Process the client message 1 -- we also return the server handshake message 1
            PKISession.ServerHandshakeMessage1 serverMessage1 = ProcessClientMessage1(clientMessage1, parameters);

            SendMessageToClient(serverMessage1);

            PKISession.ClientHandshakeMessage2 clientMessage2 = ReadMessageFromClient<PKISession.ClientHandshakeMessage2>();
            if (clientMessage2 == null)
            {
                throw new ApplicationException("Invalid handshake message received from client.");
            }

            PKISession.ServerHandshakeMessage2 serverMessage2 = ProcessClientMessage2(clientMessage1, serverMessage1, clientMessage2, parameters);

            SendMessageToClient(serverMessage2);

            //Set the session parameters
            SetSessionParameters(parameters);
        }

        /// <summary>
        /// Processes a client's handshake message 1 and returns a server handshake message 1
        /// </summary>
        protected virtual PKISession.ServerHandshakeMessage1 ProcessClientMessage1(
            PKISession.ClientHandshakeMessage1 clientMessage1, PKISession.SessionParameters parameters)
        {
            PKISession.ServerHandshakeMessage1 serverMessage1 = Session.CreateServerHandshakeMessage1Instance();

            serverMessage1.ServerCertificate = ServerSignedKey.Certificate;
            serverMessage1.ServerRequiresClientCertificate = RequireClientCertificate;
            serverMessage1.ServerRandomData = Session.GenerateRandomData();
            serverMessage1.SignedRandomClientData = Session.SignData(ServerSignedKey.PrivateKey, clientMessage1.ClientRandomData);

            return serverMessage1;
        }

        protected virtual PKISession.ServerHandshakeMessage2 ProcessClientMessage2(PKISession.ClientHandshakeMessage1 clientMessage1, PKISession.ServerHandshakeMessage1 serverMessage1, PKISession.ClientHandshakeMessage2 clientMessage2, PKISession.SessionParameters parameters)
        {
            Certificate clientCertificate = clientMessage2.ClientCertificate;

            parameters.SessionKey = SymmetricKey.FromByteArray(Session.KeyExchangeDecrypt(ServerSignedKey.PrivateKey, clientMessage2.EncryptedSessionKey));

            if (clientCertificate == null && RequireClientCertificate)
            {
                throw new ApplicationException("A client certificate is required.");
            }

            //Validate the certificate only if:

            //Client provided a cert and we need to check it
            if (clientCertificate != null && (RequireClientCertificate ||
                    ValidateClientCertificateWhenNotRequired))
            {
                CertificateSubject coveredSubject;
                PKISession.CertificateValidationIssues certIssues = Session.ValidateCertificate(clientCertificate, parameters.SubjectToVerify,
                    serverMessage1.ServerRandomData, clientMessage2.SignedRandomServerData, out coveredSubject);

                if (certIssues != PKISession.CertificateValidationIssues.None)
                {
                    Session.OnReportCertificateIssues(certIssues);
                }

                parameters.RemoteCertificate = clientCertificate;
                parameters.RemoteCertificateValidationIssues = certIssues;
                if (certIssues == PKISession.CertificateValidationIssues.None)
                {
                    parameters.CoveredSubject = coveredSubject;
                }
            }
            else if (clientCertificate != null)
            {
                //If we are not trying to validate the cert -- make sure we tell the params
                //  that it WASNT validated
                parameters.RemoteCertificate = clientCertificate;
                parameters.RemoteCertificateValidationIssues = PKISession.CertificateValidationIssues.NotValidated;
            }


            PKISession.ServerHandshakeMessage2 serverMessage2 = Session.CreateServerHandshakeMessage2Instance();

            return serverMessage2;
        }

        /// <summary>
        /// Sends a message to the client through the session
        /// </summary>
        protected virtual void SendMessageToClient(PKISession.PKISessionMessage message)
        {
            Session.SendMessageToOtherParty(message);
        }

        /// <summary>
        /// Reads a client message through the session
        /// </summary>
        protected virtual PKISession.PKISessionMessage ReadMessageFromClient()
        {
            return Session.ReadMessageFromOtherParty();
        }

        protected T ReadMessageFromClient<T>() where T : PKISession.PKISessionMessage
        {
            return ReadMessageFromClient() as T;
        }
    }
}
