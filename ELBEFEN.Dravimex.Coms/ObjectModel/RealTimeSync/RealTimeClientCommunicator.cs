using System;
using System.IO;
using System.Threading;

namespace ELBEFEN.Dravimex.Coms.ObjectModel.RealTimeSync {
    /// <summary>
    /// The client's end of a link to a host: it reads the host's transactions and hands each to
    /// the client domain.
    /// </summary>
    public abstract class RealTimeClientCommunicator {
        private RealTimeClient _client;

        /// <summary>Gets the client domain this communicator feeds.</summary>
        protected RealTimeClient Client {
            get { return _client; }
        }

        internal void SetDomain(RealTimeClient client) {
            if(Interlocked.CompareExchange(ref _client, client, null) != null)
                throw new InvalidOperationException("The communicator has already been attached to a client.");
        }

        /// <summary>
        /// Reads and processes transactions until the link ends; runs on a pool thread. An
        /// exception (also the end of the link) makes the client dispose itself.
        /// </summary>
        protected internal abstract void OnStartReading();

        /// <summary>Closes the link.</summary>
        public abstract void Disconnect();
    }

    /// <summary>
    /// Reads what a <see cref="HostStreamCommunicator"/> writes: per transaction its
    /// serialization id, then the transaction, all through one reader for the stream's life.
    /// </summary>
    public class ClientStreamCommunicator : RealTimeClientCommunicator {
        private Stream _stream;
        private TSBool _disconnected;

        public ClientStreamCommunicator(Stream stream) {
            _stream = stream;
        }

        protected internal override void OnStartReading() {
            var reader = new Serialization.BinarySerialization.BinaryReader(_stream);
            while(!_disconnected.Value) {
                byte serializationId = reader.ReadByte();
                this.Client.ProcessTransaction(this.Client.DeserializeTransaction(reader, serializationId));
            }
        }

        public override void Disconnect() {
            if(_disconnected.ToggleValue(true)) {
                _stream.Close();
            }
        }
    }
}
