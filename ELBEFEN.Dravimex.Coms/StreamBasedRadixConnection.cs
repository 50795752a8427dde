/*
 * Runs a layered handshake over a raw Stream, then hands the result to a ChannelStreamProvider
 * that carries many logical channels. The handshake first exchanges version numbers, then sets up
 * optional SSL, optional PKI authentication and encryption, and optional compression, and finally
 * sends client info through all of those layers. Outgoing proxy calls each open a channel marked
 * by a leading type byte. Incoming channels are taken by a self-rearming asynchronous accept loop
 * and dispatched on that byte to service calls, descriptor channels or sub-connections. A
 * sub-connection is another instance that runs its own handshake inside one channel of its parent.
 * Most settings resolve from a local value, then the owner, then an overridable default, and most
 * refuse changes while connected.
 */
using System;
using System.IO;
using System.Runtime.Remoting.Messaging;
using ELBEFEN.Dravimex.Coms.Compression.Streams;
using ELBEFEN.Dravimex.Coms.PKI;
using ELBEFEN.Dravimex.Coms.ProxyServices;
using ELBEFEN.Dravimex.Coms.Serialization;
using ELBEFEN.Dravimex.Coms.Serialization.BinarySerialization;
using ELBEFEN.Dravimex.Coms.Transmission;
using ELBEFEN.Dravimex.Coms.Cryptography;
using System.Net.Security;
using System.Net.Sockets;
using System.Security.Cryptography.X509Certificates;
using BinaryReader = ELBEFEN.Dravimex.Coms.Serialization.BinarySerialization.BinaryReader;
using BinaryWriter = ELBEFEN.Dravimex.Coms.Serialization.BinarySerialization.BinaryWriter;

#pragma warning disable 419 //Ambiguous reference in cref attribute: 'StreamBasedRadixConnection'. Assuming 'ELBEFEN.Dravimex.Coms.StreamBasedRadixConnection', but could have also matched other overloads including '...'.

namespace ELBEFEN.Dravimex.Coms
{
    public abstract class StreamBasedRadixConnection : RadixConnection
    {
        /// <summary>
        /// Level used by ConnectionDefaultCompressionLevel when no level was set on the connection
        /// or negotiated from the client.
        /// </summary>
        public const int DefaultCompressionLevel = 7;

        /// <summary>
        /// Sent first in every handshake. The peer's number picks the protocol branches: below 2
        /// the old protocol sends no application name, below 3 the SSL mode byte flows host to
        /// client, and below 4 client info travels uncompressed and unencrypted with no PKI step
        /// and a Version1 channel provider.
        /// </summary>
        internal const int ConnectionVersion = 6;
        /// <summary>
        /// Created on the first SetStream and kept across later calls, so the Disconnected handler
        /// is attached only once. It is cleared by Dispose, and IsConnected, the time properties
        /// and PerformPing all read it.
        /// </summary>
        private ChannelStreamProvider _streamProvider;
        /// <summary>
        /// Channel stream handed over by sub-connection setup before Connect; OnConnect consumes it
        /// once in place of a stream in the connection context.
        /// </summary>
        private Stream _initConnectStream;
        /// <summary>
        /// Null means "not set here", so SSLMode falls back to the owner and then the default. On
        /// the host side the SSL negotiation may overwrite it with an upgraded mode.
        /// </summary>
        private SSLMode? _sslMode;
        /// <summary>
        /// Holds either a configured certificate or, in host EncryptionOnly mode without one, the
        /// temporary certificate generated during negotiation.
        /// </summary>
        X509Certificate2 _hostCertificate;
        private PKIMode? _pkiMode;
        private SignedKeyPair _pkiSignedKey;
        private CertificateStore _pkiTrustedCerts;
        private bool? _pkiServerRequiresClientCertificate;
        private bool? _pkiServerValidatesClientCertificateWhenNotRequired;

        /// <summary>
        /// These three PKI results are reset at the start of each PKI negotiation with a peer of
        /// version 4 or more and filled only when a PKI session ran.
        /// </summary>
        private SymmetricKey _pkiSessionKey;
        private Certificate _pkiRemoteCertificate;
        private PKISession.CertificateValidationIssues _pkiRemoteCertIssues;

        /// <summary>
        /// Null falls back to DefaultCompressed. On the host side the client's handshake value
        /// always overwrites it.
        /// </summary>
        private bool? _compressed;
        private int? _compressionLevel;
        /// <summary>
        /// Filled only on the host side, by the version step for old peers or by
        /// NegotiateClientInfo for newer ones.
        /// </summary>
        private RadixConnection.ClientInfo _remoteClientInfo;
        /// <summary>
        /// Stays zero until NegotiateConnectionVersions runs, so any branch that checks it treats
        /// an unnegotiated connection as the oldest protocol.
        /// </summary>
        private int _remoteConnectionVersion;

        /// <summary>
        /// Supplying only an application name makes a client-side connection.
        /// </summary>
        protected StreamBasedRadixConnection(string applicationName)
            : this(applicationName, true)
        { }
        protected StreamBasedRadixConnection(bool isClientConnection)
            : this(null, isClientConnection, null)
        { }
        protected StreamBasedRadixConnection(bool isClientConnection, IRadixConnectionOwner owner)
            :           this(null, isClientConnection, null, owner)
        { }
        protected StreamBasedRadixConnection(string applicationName, bool isClientConnection)
            : this(applicationName, isClientConnection, null)
        { }
        protected StreamBasedRadixConnection(string applicationName, bool isClientConnection, object hostConnectionState)
            : this(applicationName, isClientConnection, hostConnectionState, null)
        { }
        protected StreamBasedRadixConnection(string applicationName, bool isClientConnection, object hostConnectionState, IRadixConnectionOwner owner)
            : base(applicationName, isClientConnection, hostConnectionState, owner)
        {
        }

        /// <summary>
        /// The base class is disposed first. The provider is then disconnected and its Disconnected
        /// event unhooked, so a late event cannot reach this instance through OnDisconnected.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            base.Dispose(disposing);
            if (disposing)
            {
                if (_streamProvider != null)
                {
                    _streamProvider.Disconnect();
                    _streamProvider.Disconnected -= new ChannelStreamProvider.DisconnectedHandler(_streamProvider_Disconnected);
                    _streamProvider = null;
                }
            }
        }

        /// <summary>
        /// A stored sub-connection stream takes priority and is written into the context. That lets
        /// CancelConnection close it like any other context stream.
        /// </summary>
        protected override void OnConnect(ConnectionContext connectionContext)
        {
            if (_initConnectStream != null)
            {
                connectionContext.ConnectionState = _initConnectStream;
                // Cleared so a later connect cannot reuse a channel that the earlier handshake has
                // already consumed.
                _initConnectStream = null;
            }
            else
            {
                // Without a stored stream, the caller must have put a Stream in ConnectionState.
                // Anything else, including null, is rejected.
                if (!(connectionContext.ConnectionState is Stream))
                {
                    throw new InvalidOperationException("The connection instance must be initialized with a stream.");
                }
            }
            this.SetStream((Stream)connectionContext.ConnectionState);
        }

        /// <summary>
        /// Negotiation may replace the local variable with wrapping streams such as SSL, crypto or
        /// compression. If any step fails, the original raw stream is closed and the exception
        /// rethrown, so a failed handshake does not leave the transport open.
        /// </summary>
        private void SetStream(Stream stream)
        {
            try
            {
                Stream negotiatedStream = stream;

                // ChannelStreamProviderVersion is read after this call, because it depends on the
                // version the negotiation stored.
                this.OnNegotiateConnection(ref negotiatedStream);

                if (_streamProvider == null)
                {
                    _streamProvider = new ChannelStreamProvider(this.ChannelStreamProviderVersion);
                    _streamProvider.Disconnected += new ChannelStreamProvider.DisconnectedHandler(_streamProvider_Disconnected);
                }
                _streamProvider.Connect(negotiatedStream, true);
                // Starts the accept loop. AcceptRemoteChannel re-arms it for each channel it
                // receives.
                _streamProvider.BeginAcceptRemoteChannel(new AsyncCallback(this.AcceptRemoteChannel), null);
            }
            catch
            {
                stream.Close();
                throw;
            }
        }

        /// <summary>
        /// Chooses the channel multiplexing format from the peer's connection version. For example,
        /// a peer reporting 6 gives Version2, one reporting 3 gives Version1, and an unnegotiated
        /// value of 0 also gives Version1.
        /// </summary>
        protected virtual ChannelStreamProvider.ImplementationVersions ChannelStreamProviderVersion
        {
            get 
            {
                if (this.RemoteConnectionVersion >= 4)
                {
                    return ChannelStreamProvider.ImplementationVersions.Version2;
                }
                else
                {
                    return ChannelStreamProvider.ImplementationVersions.Version1;
                }
            }
        }

        protected int RemoteConnectionVersion
        {
            get { return _remoteConnectionVersion; }
            set { _remoteConnectionVersion = value; }
        }

        /// <summary>
        /// Each side writes its own version and flushes before reading the peer's, so both can
        /// write at the same time without waiting on each other. For peers below 4, client info is
        /// also exchanged here in the clear. Newer peers defer it to NegotiateClientInfo, after
        /// encryption and compression are in place.
        /// </summary>
        protected void NegotiateConnectionVersions(Stream stream)
        {
            SerializationWriter writer = new BinaryWriter(stream);
            writer.WritePositiveInteger(ConnectionVersion);
            // Without this flush the version could sit in a buffer while this side blocks in the
            // read below, and the peer would never see it.
            stream.Flush();

            SerializationReader reader = new BinaryReader(stream);
            _remoteConnectionVersion = reader.ReadPositiveInteger();
            
            // Every check uses the peer's version, so each side chooses the branch that matches
            // what the older peer expects.
            if (this._remoteConnectionVersion < 4) {
                //Old protocol
                
                //client info:
                if (this.IsClientConnection) {
                    // Old protocol: the client writes and the host reads in the same order, so the
                    // application name is sent only when the peer understands version 2.
                    writer.WriteSerializableObject(RadixConnection.LocalConnection.RemoteClientInfo);
                    if (this._remoteConnectionVersion >= 2) {
                        writer.WriteString(this.ApplicationName);
                    }
                    stream.Flush();
                }
                if (this.IsHostConnection) {
                    this._remoteClientInfo = reader.ReadSerializableObject<RadixConnection.ClientInfo>();
                    if (this._remoteConnectionVersion >= 2) {
                        this.SetApplicationName(reader.ReadString());
                    }
                }
            }
            
        }

        /// <summary>
        /// Runs only for peers of version 4 or more, after all stream layers are in place. If PKI
        /// produced a session key but the stream is not yet encrypted (no SSL and no PKI encryption
        /// layer), the client info is sent through a temporary one-way crypto stream over an
        /// EmbeddedStream. Write mode is used on the client and read mode on the host, so the info
        /// is encrypted anyway.
        /// </summary>
        protected void NegotiateClientInfo(Stream stream)
        {
            if (this._remoteConnectionVersion >= 4) {
                Stream tmp = stream;
                bool closeCryptoStream = false;
                if (!IsEncrypted && this._pkiSessionKey != null) {
                    //create a temp encrypted stream
                    EmbeddedStream embeddedStream = null;
                    if (this.IsClientConnection) {
                        embeddedStream = new EmbeddedStream(stream, EmbeddedStream.OpenModes.Write, false);
                    }
                    else if (this.IsHostConnection) {
                        embeddedStream = new EmbeddedStream(stream, EmbeddedStream.OpenModes.Read, false);
                    }
                    CryptoStream cryptoStream = this._pkiSessionKey.CreateCryptoStream(embeddedStream, true);
                    tmp = cryptoStream;
                    closeCryptoStream = true;
                }
                // The client writes client info, then the application name, then the subclass
                // extras. The host reads in the same order, so overrides of OnWriteClientInfo and
                // OnReadClientInfo must stay mirror images.
                if (this.IsClientConnection) {
                    SerializationWriter writer = new BinaryWriter(tmp);
                    writer.WriteSerializableObject(RadixConnection.LocalConnection.RemoteClientInfo);
                    writer.WriteString(this.ApplicationName);
                    this.OnWriteClientInfo(writer);
                    tmp.Flush();
                }
                else if (this.IsHostConnection) {
                    SerializationReader reader = new BinaryReader(tmp);
                    this._remoteClientInfo = reader.ReadSerializableObject<RadixConnection.ClientInfo>();
                    this.SetApplicationName(reader.ReadString());
                    this.OnReadClientInfo(reader);
                }
                // Only the temporary wrapper created above is closed here. The negotiated stream
                // passed in is left for the channel provider.
                if (closeCryptoStream) {
                    tmp.Close();
                }
            }
        }
        /// <summary>
        /// Hook for a subclass to append extra handshake data after the application name.
        /// </summary>
        protected virtual void OnWriteClientInfo(SerializationWriter writer)
        { }
        /// <summary>
        /// Must read exactly what the peer's OnWriteClientInfo wrote, or the stream is left out of
        /// step for the channel provider.
        /// </summary>
        protected virtual void OnReadClientInfo(SerializationReader reader)
        { }

        /// <summary>
        /// With peers of version 3 or more, the client sends its mode byte and the host decides,
        /// possibly raising its own mode. With older peers the host sends its mode and the client
        /// only checks compatibility. Whatever the resulting mode, anything other than None wraps
        /// the stream in an SslStream, which becomes the stream for later steps.
        /// </summary>
        protected void NegotiateSslConnection(ref Stream stream)
        {
            if (this.IsClientConnection)
            {
                if (this._remoteConnectionVersion >= 3)
                {
                    stream.WriteByte((byte)this.SSLMode);
                    stream.Flush();
                }
                //Old protocol
                else
                {
                    int sslModeByte = stream.ReadByte();
                    if (sslModeByte == -1)
                    {
                        throw new EndOfStreamException();
                    }
                    // Old protocol check: a server sending None rejects a client wanting
                    // encryption, and a server sending Standard or EncryptionOnly rejects a client
                    // sending None. Other pairings pass without changing the client's mode.
                    SSLMode remoteMode = (SSLMode)sslModeByte;
                    switch (remoteMode)
                    {
                        case SSLMode.None: if (this.SSLMode != SSLMode.None) { throw new InvalidEncryptionSupportException("The server does not support the type of encryption requested by the client."); } break;
                        case SSLMode.Standard:
                        case SSLMode.EncryptionOnly: if (this.SSLMode == SSLMode.None) { throw new InvalidEncryptionSupportException("The server only supports an encrypted session."); } break;
                    }
                }
            }
            else if (this._remoteConnectionVersion >= 3)
            {
                int sslModeByte = stream.ReadByte();
                if (sslModeByte == -1)
                {
                    throw new EndOfStreamException();
                }
                SSLMode remoteMode = (SSLMode)sslModeByte;
                switch (remoteMode)
                {
                    case SSLMode.None: if (this.SSLMode != SSLMode.None) { throw new InvalidEncryptionSupportException("The server only supports an encrypted session."); } break;
                    // A host set to None follows a client asking for EncryptionOnly. A host
                    // already at Standard or EncryptionOnly keeps its mode.
                    case SSLMode.EncryptionOnly: if (this.SSLMode == SSLMode.None) { this._sslMode = SSLMode.EncryptionOnly; } break;
                    // A Standard request is accepted if the host is Standard or has any
                    // certificate. For example, a None or EncryptionOnly host holding a
                    // certificate is upgraded to Standard, while one without a certificate throws.
                    case SSLMode.Standard: if ((this.SSLMode != SSLMode.Standard) && (this.HostSSLCertificate == null)) { throw new InvalidEncryptionSupportException("The server does not support this level of encryption."); } else { this._sslMode = SSLMode.Standard; } break;
                }
            }
            else
            {
                //Old protocol
                stream.WriteByte((byte)this.SSLMode);
                stream.Flush();
            }

            if (this.SSLMode != SSLMode.None)
            {
                SslStream sslStream = null;
                if (this.IsClientConnection)
                {
                    // The client checks the server through ValidateSSLCallback and uses
                    // RemoteHostName as the target host, which is empty unless a parent or
                    // subclass supplies one.
                    sslStream = new SslStream(stream, false, new RemoteCertificateValidationCallback(this.ValidateSSLCallback));
                    try { sslStream.AuthenticateAsClient(this.RemoteHostName); }
                    catch (SocketException)
                    {
                        // In Standard mode a socket failure during the SSL handshake is rewrapped
                        // with a certificate hint. In other modes it is rethrown unchanged.
                        if (this.SSLMode == SSLMode.Standard)
                        {
                            throw new ApplicationException("An error occurred while establishing the connection. This is usually an indication that the remote server does not have a valid SSL certificate.");
                        }
                        else
                        {
                            throw;
                        }
                    }
                }
                else
                {
                    // The host authenticates with its certificate only and does not request one
                    // from the client.
                    sslStream = new SslStream(stream, false);
                    X509Certificate2 cert = this.HostSSLCertificate;
                    // EncryptionOnly needs no configured certificate: a temporary one is generated
                    // and stored, so HostSSLCertificate returns it from then on.
                    if ((cert == null) && (this.SSLMode == SSLMode.EncryptionOnly))
                    {
                        cert = this.GenerateSSLCertificate();
                        this._hostCertificate = cert;
                    }
                    sslStream.AuthenticateAsServer(cert);
                }

                // Later steps (PKI, compression, client info) now run inside the SSL layer.
                stream = sslStream;
            }
        }

        /// <summary>
        /// Runs only with peers of version 4 or more. Both sides write their PKI mode byte and then
        /// read the peer's. A PKI session runs if either side asks for one, and an encryption layer
        /// is added if either side asks for AuthenticateAndEncrypt. With older peers the mode is
        /// forced to None.
        /// </summary>
        protected void NegotiatePKIConnection(ref Stream stream)
        {
            if (this._remoteConnectionVersion >= 4)
            {
                this._pkiSessionKey = null;
                this._pkiRemoteCertificate = null;
                this._pkiRemoteCertIssues = PKISession.CertificateValidationIssues.None;

                PKIMode remotePkiMode = PKIMode.None;
                PKISession session = null;
                if (this.IsClientConnection)
                {
                    stream.WriteByte((byte)this.PKIMode);
                    stream.Flush();
                    int remotePkiModeByte = stream.ReadByte();
                    // A read of -1 means the peer closed during the handshake.
                    if (remotePkiModeByte < 0)
                    {
                        throw new EndOfStreamException();
                    }
                    remotePkiMode = (PKIMode)(byte)remotePkiModeByte;

                    if ((this.PKIMode != PKIMode.None) || (remotePkiMode != PKIMode.None))
                    {
                        // The client authenticates the server against a subject built from
                        // RemoteHostName.
                        ClientPKISession pkiSession = this.CreateClientPKISession(stream);
                        session = pkiSession.Session;

                        pkiSession.AuthenticateServer(new HostSubject(this.RemoteHostName));
                    }
                }
                else
                {
                    stream.WriteByte((byte)this.PKIMode);
                    stream.Flush();
                    int remotePkiModeByte = stream.ReadByte();
                    if (remotePkiModeByte < 0)
                    {
                        throw new EndOfStreamException();
                    }
                    remotePkiMode = (PKIMode)(byte)remotePkiModeByte;

                    if ((this.PKIMode != PKIMode.None) || (remotePkiMode != PKIMode.None))
                    {
                        ServerPKISession pkiSession = this.CreateServerPKISession(stream);
                        session = pkiSession.Session;

                        // The host authenticates the client against
                        // GetClientPKIAuthenticationSubject, which returns null unless overridden.
                        pkiSession.AuthenticateClient(this.GetClientPKIAuthenticationSubject());
                    }
                }

                // Results are kept for the public PKI properties and for NegotiateClientInfo,
                // which uses the session key when the stream is not encrypted.
                if (session != null)
                {
                    this._pkiSessionKey = session.SessionKey;
                    this._pkiRemoteCertificate = session.RemoteCertificate;
                    this._pkiRemoteCertIssues = session.RemoteCertificateValidationIssues;
                    // For example, a local mode that is neither None nor AuthenticateAndEncrypt,
                    // facing a peer that asks for AuthenticateAndEncrypt, still gets the crypto
                    // layer. The local mode is raised so both ends layer the same way and
                    // IsEncrypted reports true.
                    if ((this.PKIMode == PKIMode.AuthenticateAndEncrypt) || (remotePkiMode == PKIMode.AuthenticateAndEncrypt))
                    {
                        CryptoStream cryptoStream = this._pkiSessionKey.CreateCryptoStream(stream, true);
                        stream = cryptoStream;
                        this._pkiMode = PKIMode.AuthenticateAndEncrypt;
                    }
                }
            }
            else
            { 
                //Old protocol
                this._pkiMode = PKIMode.None;
            }
        }

        /// <summary>
        /// The client decides. It sends a 4-byte little-endian int holding its level, or 0 when
        /// uncompressed, and the host adopts that value even if its own default differs. For
        /// example, a client with Compressed true and no level set sends 7, and the host stores
        /// compressed true with level 7. This step is not gated on the peer's version.
        /// </summary>
        protected void NegotiateCompressionConnection(ref Stream stream)
        {
            if (this.IsClientConnection)
            {
                    // The writer is left undisposed, because disposing a System.IO.BinaryWriter
                    // would close the stream under it.
                    System.IO.BinaryWriter writer = new System.IO.BinaryWriter(stream);
                    if (this.Compressed)
                    {
                        writer.Write((int)this.CompressionLevel);
                    }
                    else
                    { 
                        writer.Write((int)0); 
                    }
                    stream.Flush();
            }
            else
            {
                System.IO.BinaryReader reader = new System.IO.BinaryReader(stream);
                int compressionLevel = reader.ReadInt32();
                // Zero is the "no compression" signal. Any other value is stored as the level
                // without going through the CompressionLevel setter's validation.
                if (compressionLevel == 0)
                {
                    this._compressed = false;
                }
                else
                {
                    this._compressed = true;
                    this._compressionLevel = compressionLevel;
                }
            }

            // Both sides wrap after the exchange, so the compression layer sits outside any SSL or
            // PKI crypto layer.
            if (this.Compressed)
            {
                CompressionStream compStream = new CompressionStream(stream, this.CompressionLevel);
                stream = compStream;
            }
        }

        /// <summary>
        /// The order matters on both ends. Versions come first because every later step branches on
        /// them; SSL comes before PKI so PKI messages travel inside TLS; compression comes after
        /// encryption; client info comes last so it passes through all layers. An override must
        /// keep the peer's order, since each step reads exactly what the other side wrote.
        /// </summary>
        protected virtual void OnNegotiateConnection(ref Stream stream)
        {
            this.NegotiateConnectionVersions(stream);
            this.NegotiateSslConnection(ref stream);
            this.NegotiatePKIConnection(ref stream);
            this.NegotiateCompressionConnection(ref stream);

            this.NegotiateClientInfo(stream);
        }

        /// <summary>
        /// Reports true when SSL is active or a PKI key exists with encryption mode on.
        /// NegotiateClientInfo uses it to avoid adding a second temporary crypto layer.
        /// </summary>
        protected virtual bool IsEncrypted
        {
            get 
            { 
                return ((this.SSLMode != SSLMode.None)
                        || ((this.PKISessionKey != null) && (this.PKIMode == PKIMode.AuthenticateAndEncrypt))); 
            }
        }

        /// <summary>
        /// Passed to the SslStream only on the client side. No errors means accept, and
        /// EncryptionOnly accepts any certificate. A report of exactly RemoteCertificateChainErrors
        /// defers to Security.VerifyCertificate. Because SslPolicyErrors is a flag set, chain
        /// errors combined with a name mismatch fall through to rejection.
        /// </summary>
        private bool ValidateSSLCallback(object sender, X509Certificate certificate, X509Chain chain, SslPolicyErrors sslPolicyErrors)
        {
            if (sslPolicyErrors != SslPolicyErrors.None)
            {
                if (sslPolicyErrors == SslPolicyErrors.RemoteCertificateNotAvailable && this.IsHostConnection)
                {
                    return true;
                }
                else if (this.SSLMode == SSLMode.EncryptionOnly)
                {
                    return true; //Ignore certificate validation for encryption-only mode
                }
                else if (sslPolicyErrors == SslPolicyErrors.RemoteCertificateChainErrors)
                {
                    X509Certificate2 cert = certificate as X509Certificate2;
                    if (cert != null)
                    {
                        return Security.VerifyCertificate(cert);
                    }
                }

                return false;
            }
            else
            {
                return true;
            }
        }

        /// <summary>
        /// Forwards the provider's disconnect to this connection's own disconnect notification.
        /// </summary>
        private void _streamProvider_Disconnected(ChannelStreamProvider sender, EventArgs e)
        {
            this.OnDisconnected(EventArgs.Empty);
        }

        /// <summary>
        /// Errors from the provider are swallowed, so disconnect never throws.
        /// </summary>
        protected override void PerformDisconnect()
        {
            try 
            {
                if (_streamProvider != null)
                {
                    _streamProvider.Disconnect();
                }
            }
            catch
            { }
        }

        /// <summary>
        /// Disconnects the provider and closes the raw context stream, ignoring any errors from
        /// either.
        /// </summary>
        protected override void CancelConnection(ConnectionContext connectionContext)
        {
            try
            {
                this.PerformDisconnect();
                if (connectionContext.ConnectionState is Stream)
                {
                    ((Stream)connectionContext.ConnectionState).Close();
                }
            }
            catch
            { }
        }

        /// <summary>
        /// Writes the type byte first so the peer's OnProcessRemoteChannelStream can dispatch on
        /// it. Type 1 is a service call, 2 a descriptor channel, 3 a descriptor sub-connection, and
        /// 100 to 124 typed sub-connections.
        /// </summary>
        public virtual ChannelStream OpenRemoteChannel(byte channelType)
        {
            if (_streamProvider == null)
            {
                throw new InvalidOperationException("A connection has not been established.");
            }
            ChannelStream channelStream = _streamProvider.CreateChannel();
            channelStream.WriteByte(channelType);
            return channelStream;
        }
        /// <summary>
        /// Descriptor channels use type 2, matching the peer's case that reads a ChannelDescriptor.
        /// </summary>
        public virtual ChannelStream OpenRemoteChannel(ChannelDescriptor channelDescriptor)
        {
            return this.OpenRemoteChannel(channelDescriptor, 2);
        }

        /// <summary>
        /// Sends the type byte and then the serialized descriptor, flushing so the peer can read
        /// the descriptor before anything else is written.
        /// </summary>
        private ChannelStream OpenRemoteChannel(ChannelDescriptor channelDescriptor, byte channelType)
        {
            ChannelStream channelStream = this.OpenRemoteChannel(channelType);
            
            BinaryWriter writer = new BinaryWriter(channelStream);
            writer.WriteSerializableAbstractObject(channelDescriptor);

            channelStream.Flush();

            return channelStream;
        }

        /// <summary>
        /// Each proxy call opens a fresh type 1 channel. The connection and channel are registered
        /// as current for the duration of the send, and exceptions are turned into ReturnMessage
        /// results instead of propagating. Only the exception paths close the channel here.
        /// </summary>
        protected override IMessage ProcessProxyInvoke(ServiceProxy serviceProxy, ProxyMethodCall methodCall, IMethodCallMessage proxyMessage)
        {
            bool closeStream = false;
            ChannelStream stream = this.OpenRemoteChannel(1);
            // Cleared in finally, so a failed call never leaves this connection registered as
            // current on the thread.
            RadixConnection.SetCurrentLocalConnection(this, stream);
            try
            {
                ProxyMethodReturn methodReturn = this.ServiceEngine.SendStreamServiceCall(this, methodCall, stream, null);
                if (!methodReturn.IsExceptionReturn)
                {
                    return new ReturnMessage(methodReturn.ReturnValue, null, 0, proxyMessage.LogicalCallContext, proxyMessage);
                }
                else
                {
                    closeStream = true;
                    return new ReturnMessage(GetException(methodReturn.ReturnException), proxyMessage);
                }
            }
            catch (Exception ex)
            {
                closeStream = true;
                return new ReturnMessage(GetException(ex), proxyMessage);
            }
            finally
            {
                RadixConnection.ClearCurrentLocalConnection(this);
                if (closeStream) { stream.Close(); }
            }
        }

        /// <summary>
        /// Callback for the accept loop. The provider field is copied to a local so a concurrent
        /// Dispose clearing it cannot cause a null dereference mid-callback. A null channel ends
        /// the loop. Any exception, including one from EndAcceptRemoteChannel, is swallowed and
        /// also ends the loop, because re-arming happens only after a channel is received.
        /// </summary>
        private void AcceptRemoteChannel(IAsyncResult result)
        {
            try
            {
                ChannelStreamProvider streamProvider = _streamProvider;
                if (streamProvider != null)
                {
                    // Defaults to closing. Handlers that hand the channel on, such as descriptor
                    // channels and accepted sub-connections, clear it.
                    bool closeChannel = true;
                    ChannelStream stream = streamProvider.EndAcceptRemoteChannel(result);

                    if (stream != null)
                    {
                        // Re-armed before the channel is handled, so other channels can be
                        // accepted while a slow request is still running.
                        streamProvider.BeginAcceptRemoteChannel(new AsyncCallback(this.AcceptRemoteChannel), null);

                        RadixConnection.SetCurrentRemoteConnection(this, stream);
                        try
                        {
                            try
                            {
                                OnProcessRemoteChannelStream(stream, ref closeChannel);
                            }
                            catch (Exception ex)
                            {
                                // A handler failure is reported back to the peer on the same
                                // channel before the channel is closed.
                                stream.WriteException(ex);
                                closeChannel = true;
                            }
                        }
                        finally
                        {
                            RadixConnection.ClearCurrentRemoteConnection(this);
                            if (closeChannel) { stream.Close(); }
                        }
                    }
                }
            }
            catch 
            { }
        }

        /// <summary>
        /// Reads the leading type byte written by OpenRemoteChannel and passes it to the service
        /// engine. An empty channel throws EndOfStreamException, which the accept loop reports back
        /// on the channel.
        /// </summary>
        protected virtual void OnProcessRemoteChannelStream(ChannelStream stream, ref bool closeChannel)
        {
            int rt = stream.ReadByte();
            if (rt < 0)
            {
                throw new EndOfStreamException();
            }
            byte requestType = (byte)rt;
            
            this.ServiceEngine.ProcessRemoteChannelStream(this, stream, requestType, ref closeChannel);
        }
        /// <summary>
        /// Dispatches a channel by its type byte and sets closeChannel to say who owns the channel
        /// afterwards.
        /// </summary>
        protected internal virtual void OnProcessRemoteChannelStream(ChannelStream stream, byte channelType, ref bool closeChannel)
        {
            switch (channelType)
            {
                // Service calls always close their channel once handled.
                case 1: closeChannel = true; ProcessServiceEngineRemoteCall(stream);  break;
                case 2:
                    {
                        BinaryReader reader = new BinaryReader(stream);
                        ChannelDescriptor channelDescriptor = reader.ReadSerializableAbstractObject<ChannelDescriptor>();
                        // Ownership passes to OnAcceptRemoteChannel, which closes the channel
                        // unless overridden.
                        closeChannel = false; OnAcceptRemoteChannel(channelDescriptor, stream); break;
                    }
                case 3:
                    {
                        BinaryReader reader = new BinaryReader(stream);
                        SubConnectionDescriptor channelDescriptor = reader.ReadSerializableAbstractObject<SubConnectionDescriptor>();

                        // The subclass returns a new, unconnected instance or null to refuse. An
                        // accepted instance becomes a host-side sub-connection whose handshake
                        // runs over this channel, stored in _initConnectStream for OnConnect, so
                        // the channel stays open.
                        StreamBasedRadixConnection subconnection = OnAcceptSubConnection(channelDescriptor);
                        if (subconnection != null)
                        {
                            if (subconnection.IsConnected) { throw new InvalidOperationException("A non-connected connection instance must be used."); }
                            subconnection.SetIsClientConnection(false);
                            subconnection._initConnectStream = stream;
                            subconnection.SetParentConnection(this);
                            subconnection.Connect();
                            closeChannel = false;
                        }
                        else
                        {
                            closeChannel = true;
                        }
                        break;
                    }
                default:
                    {
                        // The range is inclusive, 25 types in all. For example, 100 and 124 are
                        // accepted, while 99 and 125 reach the exception below. These channels
                        // carry no descriptor; the type byte itself is passed to
                        // OnAcceptSubConnection.
                        if (channelType >= 100 && channelType <= 124)
                        {
                            StreamBasedRadixConnection subconnection = OnAcceptSubConnection(stream, channelType);
                            if (subconnection != null)
                            {
                                if (subconnection.IsConnected) { throw new InvalidOperationException("A non-connected connection instance must be used."); }
                                subconnection.SetIsClientConnection(false);
                                subconnection._initConnectStream = stream;
                                subconnection.SetParentConnection(this);
                                subconnection.Connect();
                                closeChannel = false;
                            }
                            else
                            {
                                closeChannel = true;
                            }
                        }
                        else
                        {
                            // Reported back through the accept loop's WriteException, after which
                            // the channel is closed.
                            throw new InvalidOperationException("Invalid protocol or command.");
                        }
                        break;
                    }
            }
        }

        /// <summary>
        /// Default refuses descriptor channels by closing them. An override takes ownership of the
        /// stream.
        /// </summary>
        protected virtual void OnAcceptRemoteChannel(ChannelDescriptor channelDescriptor, ChannelStream stream)
        {
            stream.Close();
        }

        /// <summary>
        /// In this class's dispatch, only types 100 to 124 reach the peer's
        /// OnAcceptSubConnection(stream, type) hook; 1, 2 and 3 have other meanings.
        /// </summary>
        public void OpenSubConnection(StreamBasedRadixConnection subConnection, byte subConnectionChannelType)
        {
            this.OpenSubConnection(subConnection, null, subConnectionChannelType);
        }
        /// <summary>
        /// The check comes before the channel is opened, so a connected instance is rejected
        /// without a stray channel reaching the peer.
        /// </summary>
        public virtual void OpenSubConnection(StreamBasedRadixConnection subConnection, EventHandler disconnectedCallback, byte subConnectionChannelType)
        {
            if (subConnection.IsConnected) { throw new InvalidOperationException("A non-connected connection instance must be used."); }

            ChannelStream subConnStream = this.OpenRemoteChannel(subConnectionChannelType);
            this.OpenSubConnection(subConnection, disconnectedCallback, subConnStream);
        }

        public void OpenSubConnection(StreamBasedRadixConnection subConnection, SubConnectionDescriptor descriptor)
        {
            this.OpenSubConnection(subConnection, null, descriptor);
        }
        /// <summary>
        /// Uses type 3 with the descriptor written first, matching the peer's case that reads a
        /// SubConnectionDescriptor.
        /// </summary>
        public virtual void OpenSubConnection(StreamBasedRadixConnection subConnection, EventHandler disconnectedCallback, SubConnectionDescriptor descriptor)
        {
            if (subConnection.IsConnected) { throw new InvalidOperationException("A non-connected connection instance must be used."); }

            ChannelStream subConnStream = this.OpenRemoteChannel(descriptor, 3);
            this.OpenSubConnection(subConnection, disconnectedCallback, subConnStream);
        }

        /// <summary>
        /// Marks the sub-connection as the client end, gives it the channel as its initial stream
        /// and links it to this parent, then connects it with or without a disconnect callback. If
        /// connecting throws, the channel is closed and the exception rethrown.
        /// </summary>
        private void OpenSubConnection(StreamBasedRadixConnection subConnection, EventHandler disconnectedCallback, ChannelStream subConnStream)
        {
            try
            {
                subConnection.SetIsClientConnection(true);
                subConnection._initConnectStream = subConnStream;
                subConnection.SetParentConnection(this);
                if (disconnectedCallback == null)
                {
                    subConnection.Connect();
                }
                else
                {
                    subConnection.Connect(disconnectedCallback);
                }
            }
            catch
            {
                subConnStream.Close();
                throw;
            }
        }

        /// <summary>
        /// Returning null refuses the sub-connection, and the dispatcher then closes the channel.
        /// </summary>
        protected virtual StreamBasedRadixConnection OnAcceptSubConnection(ChannelStream stream, byte subConnectionChannelType)
        {
            return null;
        }

        protected virtual StreamBasedRadixConnection OnAcceptSubConnection(SubConnectionDescriptor descriptor)
        {
            return null;
        }

        /// <summary>
        /// Resolves from the local value to DefaultCompressed. Unlike the SSL and PKI settings
        /// there is no owner fallback.
        /// </summary>
        public virtual bool Compressed
        {
            get 
            {
                if (this._compressed != null)
                {
                    return this._compressed.Value;
                }
                return this.DefaultCompressed;
            }
            set 
            {
                if (this.IsConnected)
                {
                    throw new InvalidOperationException("Compression parameters cannot be set while connected.");
                }
                this._compressed = value;
            }
        }
        protected virtual bool DefaultCompressed
        {
            get { return false; }
        }
        /// <summary>
        /// Exposes the raw nullable value, where null means no local setting.
        /// </summary>
        [Obsolete]public virtual bool? Compressed2
        {
            get
            {
                return this._compressed;
            }
            set
            {
                if (this.IsConnected)
                {
                    throw new InvalidOperationException("Compression parameters cannot be set while connected.");
                }
                this._compressed = value;
            }
        }

        /// <summary>
        /// Resolves from the local or negotiated level to ConnectionDefaultCompressionLevel. Values
        /// set here are checked by Utils.ValidateCompressionLevel.
        /// </summary>
        public virtual int CompressionLevel
        {
            get 
            {
                if (this._compressionLevel != null)
                {
                    return this._compressionLevel.Value;
                }
                return this.ConnectionDefaultCompressionLevel;
            }
            set 
            {
                if (this.IsConnected)
                {
                    throw new InvalidOperationException("Compression parameters cannot be set while connected.");
                }
                Utils.ValidateCompressionLevel(value);
                this._compressionLevel = value;
            }
        }

        protected virtual int ConnectionDefaultCompressionLevel
        {
            get
            {
                return DefaultCompressionLevel;
            }
        }

        /// <summary>
        /// Used as the SSL target host and the PKI server subject. It comes from the parent chain,
        /// or is empty when there is no parent; subclasses with a real endpoint override it.
        /// </summary>
        protected virtual string RemoteHostName
        {
            get 
            {
                if (this.ParentStreamBasedConnection != null)
                {
                    return this.ParentStreamBasedConnection.RemoteHostName;
                }
                return string.Empty; 
            }
        }


        /// <summary>
        /// Resolves from the local or negotiated value, then the owner, then DefaultSSLMode, which
        /// is None.
        /// </summary>
        public SSLMode SSLMode
        {
            get
            {
                if (this._sslMode != null) 
                { 
                    return this._sslMode.Value; 
                }
                if (this.Owner != null)
                {
                    return this.Owner.SSLMode;
                }
                return this.DefaultSSLMode;
            }
            set
            {
                if (this.IsConnected)
                {
                    throw new InvalidOperationException("SSL parameters cannot be set while connected.");
                }

                this._sslMode = value;
            }
        }
        protected virtual SSLMode DefaultSSLMode
        {
            get { return SSLMode.None; }
        }

        /// <summary>
        /// Resolves from the local or generated certificate, then the owner, then null. On the host
        /// side a null result matters in negotiation.
        /// </summary>
        public virtual X509Certificate2 HostSSLCertificate
        {
            get 
            {
                if (this._hostCertificate != null)
                {
                    return this._hostCertificate;
                }
                if (this.Owner != null)
                {
                    return this.Owner.HostSSLCertificate;
                }
                return null;
            }
            set
            {
                if (this.IsConnected)
                {
                    throw new InvalidOperationException("SSL parameters cannot be set while connected.");
                }

                this._hostCertificate = value;
            }
        }

        /// <summary>
        /// Called only on the host in EncryptionOnly mode when no certificate is available.
        /// Override to supply a different temporary certificate.
        /// </summary>
        protected virtual X509Certificate2 GenerateSSLCertificate()
        {
            return Security.GenerateTempSSLCertificate();
        }

        /// <summary>
        /// Resolves from the local or negotiated mode, then the owner, then DefaultPKIMode.
        /// Negotiation may raise it to AuthenticateAndEncrypt.
        /// </summary>
        public PKIMode PKIMode
        {
            get
            {
                if (this._pkiMode != null)
                {
                    return this._pkiMode.Value;
                }
                if (this.Owner != null)
                {
                    return this.Owner.PKIMode;
                }
                return this.DefaultPKIMode;
            }
            set
            {
                if (this.IsConnected)
                {
                    throw new InvalidOperationException("SSL parameters cannot be set while connected.");
                }

                this._pkiMode = value;
            }
        }
        protected virtual PKIMode DefaultPKIMode
        {
            get { return PKIMode.None; }
        }

        /// <summary>
        /// Read when a PKI session is created, as the client's or the server's signed key.
        /// </summary>
        public SignedKeyPair SignedPKIKey
        {
            get
            {
                if (this._pkiSignedKey != null)
                {
                    return this._pkiSignedKey;
                }
                if (this.Owner != null)
                {
                    return this.Owner.SignedPKIKey;
                }
                return null;
            }
            set
            {
                if (this.IsConnected)
                {
                    throw new InvalidOperationException("SSL parameters cannot be set while connected.");
                }
                this._pkiSignedKey = value;
            }
        }

        /// <summary>
        /// Creates an empty store on first read. The setter has no connected check, and assigning
        /// null brings back lazy creation. IsTrustedCertificate reads the field directly, so it
        /// never creates the store.
        /// </summary>
        public CertificateStore TrustedPKICertificates
        {
            get
            {
                if (this._pkiTrustedCerts == null)
                {
                    this._pkiTrustedCerts = new CertificateStore();
                }
                return this._pkiTrustedCerts;
            }
            set
            {
                this._pkiTrustedCerts = value;
            }
        }
        

        /// <summary>
        /// Falls back to the owner's value, and to false when there is no owner. It is read when a
        /// server PKI session is created.
        /// </summary>
        public bool ServerRequiresClientPKICertificate
        {
            get
            {
                if (this._pkiServerRequiresClientCertificate != null)
                {
                    return this._pkiServerRequiresClientCertificate.Value;
                }
                return this.Owner != null && this.Owner.ServerRequiresClientPKICertificate;
            }
            set
            {
                if (this.IsConnected)
                {
                    throw new InvalidOperationException("SSL parameters cannot be set while connected.");
                }
                this._pkiServerRequiresClientCertificate = value;
            }
        }

        public bool ServerValidatesClientPKICertificateWhenNotRequired
        {
            get
            {
                if (this._pkiServerValidatesClientCertificateWhenNotRequired != null)
                {
                    return this._pkiServerValidatesClientCertificateWhenNotRequired.Value;
                }
                return this.Owner != null && this.Owner.ServerValidatesClientPKICertificateWhenNotRequired;
            }
            set
            {
                if (this.IsConnected)
                {
                    throw new InvalidOperationException("SSL parameters cannot be set while connected.");
                }
                this._pkiServerValidatesClientCertificateWhenNotRequired = value;
            }
        }

        /// <summary>
        /// Null until a PKI session completes with a peer of version 4 or more. It is reset at the
        /// start of each such negotiation.
        /// </summary>
        public SymmetricKey PKISessionKey
        {
            get { return _pkiSessionKey; }
        }

        public Certificate RemotePKICertificate
        {
            get { return _pkiRemoteCertificate; }
        }

        public PKISession.CertificateValidationIssues RemotePKICertificateValidationIssues
        {
            get { return _pkiRemoteCertIssues; }
        }

        /// <summary>
        /// Override points for customizing the PKI session objects. Both receive the current
        /// negotiated stream.
        /// </summary>
        protected virtual ClientRadixConnectionPKISession CreateClientPKISession(Stream transportStream)
        {
            return new ClientRadixConnectionPKISession(this, transportStream);
        }

        protected virtual ServerRadixConnectionPKISession CreateServerPKISession(Stream transportStream)
        {
            return new ServerRadixConnectionPKISession(this, transportStream);
        }

        /// <summary>
        /// Subject the host checks the client's certificate against. Null by default.
        /// </summary>
        protected virtual CertificateSubject GetClientPKIAuthenticationSubject()
        {
            return null;
        }

        /// <summary>
        /// Static access to the protected trust check, for code outside the class hierarchy.
        /// </summary>
        public static bool IsTrustedCertificateForConnection(StreamBasedRadixConnection connection, Certificate certificate)
        {
            return connection.IsTrustedCertificate(certificate);
        }

        /// <summary>
        /// A certificate is trusted if it is in this connection's own store, or trusted by the
        /// parent (when allowed, recursing up through the parent's own stores, parents and owner),
        /// or trusted by the owner. Otherwise it is not trusted.
        /// </summary>
        protected virtual bool IsTrustedCertificate(Certificate certificate)
        {
            if ((this._pkiTrustedCerts != null) && (this._pkiTrustedCerts.Contains(certificate)))
            {
                return true;
            }
            if ((this.ParentStreamBasedConnection != null)
                && this.AllowTrustedCertificatesFromParentConnection 
                && this.ParentStreamBasedConnection.IsTrustedCertificate(certificate))
            {
                return true;
            }
            if ((this.Owner != null) && (this.Owner.IsTrustedCertificate(certificate)))
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// A sub-connection can override this to false so it stops inheriting its parent's trusted
        /// certificates.
        /// </summary>
        protected virtual bool AllowTrustedCertificatesFromParentConnection
        {
            get { return true; }
        }

        public StreamBasedRadixConnection ParentStreamBasedConnection
        {
            get { return this.ParentConnection as StreamBasedRadixConnection; }
        }

        /// <summary>
        /// The session's ValidateCertificate calls this hook, and the default calls back into the
        /// session's base implementation. An override can add checks and still reach the standard
        /// validation without recursing.
        /// </summary>
        protected virtual PKISession.CertificateValidationIssues OnValidatePKICertificate(RadixConnectionPKISession pkiSession, Certificate certificate, CertificateSubject subjectToVerify, byte[] dataToVerify, byte[] signedDataToVerify, out CertificateSubject coveredSubject)
        {
            return pkiSession.BaseValidateCertificate(certificate, subjectToVerify, dataToVerify, signedDataToVerify, out coveredSubject);
        }

        protected virtual void OnReportPKICertificateIssues(RadixConnectionPKISession pkiSession, PKISession.CertificateValidationIssues validationIssues)
        {
            pkiSession.BaseOnReportCertificateIssues(validationIssues);
        }

        /// <summary>
        /// Adapts PKISession to this connection. Trust and validation go back to the connection's
        /// hooks, and each handshake message is a serialized abstract object on the transport
        /// stream, flushed after every write so the peer can read it.
        /// </summary>
        public class RadixConnectionPKISession : PKISession
        {
            public readonly StreamBasedRadixConnection RadixConnection;
            public readonly Stream TransportStream;

            public RadixConnectionPKISession(StreamBasedRadixConnection radixConnection, Stream stream)
            {
                this.RadixConnection = radixConnection;
                this.TransportStream = stream;
            }

            public override bool IsTrustedCertificate(Certificate certificate)
            {
                return this.RadixConnection.IsTrustedCertificate(certificate);
            }

            public override CertificateValidationIssues ValidateCertificate(Certificate certificate, CertificateSubject subjectToVerify, byte[] dataToVerify, byte[] signedDataToVerify, out CertificateSubject coveredSubject)
            {
                return this.RadixConnection.OnValidatePKICertificate(this, certificate, subjectToVerify, dataToVerify, signedDataToVerify, out coveredSubject);
            }

            /// <summary>
            /// Gives the connection's hook a path to PKISession's own validation, bypassing the
            /// override above.
            /// </summary>
            internal CertificateValidationIssues BaseValidateCertificate(Certificate certificate, CertificateSubject subjectToVerify, byte[] dataToVerify, byte[] signedDataToVerify, out CertificateSubject coveredSubject)
            {
                return base.ValidateCertificate(certificate, subjectToVerify, dataToVerify, signedDataToVerify, out coveredSubject);
            }

            public override void OnReportCertificateIssues(CertificateValidationIssues validationIssues)
            {
                this.RadixConnection.OnReportPKICertificateIssues(this, validationIssues);
            }

            internal void BaseOnReportCertificateIssues(CertificateValidationIssues validationIssues)
            {
                base.OnReportCertificateIssues(validationIssues);
            }

            public override void SendMessageToOtherParty(PKISessionMessage message)
            {
                BinaryWriter writer = new BinaryWriter(this.TransportStream);
                writer.WriteSerializableAbstractObject(message);
                this.TransportStream.Flush();
            }

            public override PKISessionMessage ReadMessageFromOtherParty()
            {
                BinaryReader reader = new BinaryReader(this.TransportStream);
                return reader.ReadSerializableAbstractObject<PKISessionMessage>();
            }
        }

        /// <summary>
        /// Supplies the connection's signed key as the client key.
        /// </summary>
        public class ClientRadixConnectionPKISession : ClientPKISession
        {
            public ClientRadixConnectionPKISession(StreamBasedRadixConnection radixConnection, Stream stream)
                : base(new RadixConnectionPKISession(radixConnection, stream))
            {
                this.ClientSignedKey = radixConnection.SignedPKIKey;
            }
        }

        /// <summary>
        /// Reads the signed key and client-certificate policy from the connection once, at
        /// construction. Changes after that do not affect the running session.
        /// </summary>
        public class ServerRadixConnectionPKISession : ServerPKISession
        {
            public ServerRadixConnectionPKISession(StreamBasedRadixConnection radixConnection, Stream stream)
                : base(new RadixConnectionPKISession(radixConnection, stream))
            {
                this.ServerSignedKey = radixConnection.SignedPKIKey;
                this.RequireClientCertificate = radixConnection.ServerRequiresClientPKICertificate;
                this.ValidateClientCertificateWhenNotRequired = radixConnection.ServerValidatesClientPKICertificateWhenNotRequired;
            }
        }

        /// <summary>
        /// The property setters check this value, so settings can change again once the provider
        /// reports disconnected.
        /// </summary>
        public override bool IsConnected
        {
            get { return this._streamProvider != null && this._streamProvider.Connected; }
        }

        /// <summary>
        /// This and the two following times, and PerformPing, read the provider directly, so they
        /// assume a stream has been set.
        /// </summary>
        public override DateTime ConnectedTime
        {
            get
            {
                return this._streamProvider.ConnectedTime;
            }
        }

        public override DateTime LastSendTime
        {
            get
            {
                return this._streamProvider.LastSendTime;
            }
        }

        public override DateTime LastReceiveTime
        {
            get
            {
                return this._streamProvider.LastReceiveTime;
            }
        }

        /// <summary>
        /// Pings are sent only when PerformPing is called; this connection keeps no internal ping
        /// timer.
        /// </summary>
        protected override bool InternalPingTimer
        {
            get
            {
                return false;
            }
        }
        protected override PingResult PerformPing(TimeSpan timeout)
        {
            return this._streamProvider.Ping(timeout);
        }

        /// <summary>
        /// Only the host side receives client info. A client-side connection returns null.
        /// </summary>
        public override ClientInfo RemoteClientInfo
        {
            get
            {
                if (this.IsHostConnection)
                {
                    return this._remoteClientInfo;
                }
                return null;
            }
        }
    }
}
