using System;
using System.IO;
using System.Threading;

namespace ELBEFEN.Dravimex.Coms.ObjectModel.RealTimeSync {
    /// <summary>
    /// The host's end of one client link. It drains its own copy of the host's transaction queue
    /// and hands each transaction on to the client.
    /// </summary>
    public abstract class RealTimeHostCommunicator {
        private RealTimeHost _host;
        private TransactionQueue _txnQueue;
        private readonly object _processLock = new object();
        private TSBool _disconnected;

        /// <summary>Gets the host this communicator is attached to.</summary>
        protected RealTimeHost Host {
            get { return _host; }
        }

        internal void SetDomain(RealTimeHost host) {
            if(Interlocked.CompareExchange(ref _host, host, null) != null)
                throw new InvalidOperationException("The communicator has already been attached to a host.");
        }

        internal void Initialize(TransactionQueue txnQueue) {
            _txnQueue = txnQueue;
        }

        /// <summary>Sends one transaction to the client.</summary>
        protected internal abstract void OnProcessHostTransaction(Transaction txn);

        /// <summary>Called after a run of transactions was sent, e.g. to flush them.</summary>
        protected internal virtual void OnHostTransactionsProcessed() { }

        /// <summary>
        /// Sends every transaction queued since the last call. Only one thread sends at a time; a
        /// caller waits up to waitPeriod for another one to finish. A failure disconnects.
        /// </summary>
        internal void ProcessHostTransactions(TimeSpan waitPeriod) {
            if(this.IsDisconnected || !Monitor.TryEnter(_processLock, waitPeriod)) return;
            try {
                bool processed = false;
                while(!this.IsDisconnected && _txnQueue.HasDequeueItem()) {
                    OnProcessHostTransaction(_txnQueue.Dequeue());
                    processed = true;
                }
                if(processed) OnHostTransactionsProcessed();
            }
            catch {
                Disconnect();
            }
            finally {
                Monitor.Exit(_processLock);
            }
        }

        /// <summary>Gets whether the link is closed; the host then drops this communicator.</summary>
        public bool IsDisconnected {
            get { return _disconnected.Value; }
        }

        public void Disconnect() {
            if(_disconnected.ToggleValue(true)) {
                try {
                    OnDisconnect();
                }
                catch { }
            }
        }

        /// <summary>Closes the link.</summary>
        protected virtual void OnDisconnect() { }
    }

    /// <summary>
    /// Writes the host's transactions to a stream, all through one writer for the stream's life;
    /// a <see cref="ClientStreamCommunicator"/> reads them on the other end.
    /// </summary>
    public class HostStreamCommunicator : RealTimeHostCommunicator {
        private Stream _stream;
        private Serialization.BinarySerialization.BinaryWriter _writer;

        public HostStreamCommunicator(Stream stream) {
            _stream = stream;
        }

        protected internal override void OnProcessHostTransaction(Transaction txn) {
            if(_writer == null) _writer = new Serialization.BinarySerialization.BinaryWriter(_stream);
            this.Host.SerializeTransaction(_writer, txn);
        }

        protected internal override void OnHostTransactionsProcessed() {
            _stream.Flush();
        }

        protected override void OnDisconnect() {
            _stream.Close();
        }
    }
}
