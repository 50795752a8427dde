using System;
using System.IO;
using System.Collections.Generic;
using System.Threading;
using ELBEFEN.Dravimex.Coms.Serialization;

namespace ELBEFEN.Dravimex.Coms.ObjectModel.RealTimeSync {
    /// <summary>
    /// Represents a host domain for RealTimeObjects to be shared with client objects.
    /// </summary>
    public class RealTimeHost : RealTimeDomain {
        /// The duration to wait between periodic processing of all client communicators
        private static readonly TimeSpan CommunicatorWakeTimerInterval = TimeSpan.FromSeconds(60);

        /// The duration passed to each communicator when processing its host transactions
        private static readonly TimeSpan CommunicatorProcessingWaitPeriod = TimeSpan.FromMilliseconds(250);

        /// The duration to wait between processing of all client objects after some transactions have already been queued
        private static readonly TimeSpan NewQueuedItemsTimerInterval = TimeSpan.FromMilliseconds(150);

        /// The counter value for establishing a unique ID for all RealTimeObjects in the domain
        private int _hostedObjectIdCounter;

        /// The instance of TransactionQueue used by the host for storing all transactions
        private TransactionQueue _txnQueue;

        /// A list of all the clients hooked up to the host.
        private List<RealTimeHostCommunicator> _communicators;

        /// For waking up processing of communicators every-so-often
        private System.Threading.Timer _communicatorWakeTimer;

        /// A timer to momentalily wake communicator processing after queueing a newly queued transaction
        private AutoResetTimer _newQueuedItemsTimer;

        /// Initializes a new instance of the RealTimeHost class.
        public RealTimeHost() {
            // One for all.
            _txnQueue = new TransactionQueue();

            // List to store all attached communicators.
            _communicators = new List<RealTimeHostCommunicator>();

            // Wakes processing every 60 seconds even when nothing is queued, so disconnected
            // communicators are cleaned up and slow ones keep draining.
            _communicatorWakeTimer = new System.Threading.Timer(ProcessCommunicatorsTimerCallback, null, CommunicatorWakeTimerInterval, CommunicatorWakeTimerInterval);

            // Each enqueue re-triggers this timer, so bursts of transactions are sent together
            // about 150 ms after the activity.
            _newQueuedItemsTimer = new AutoResetTimer(ProcessCommunicatorsTimerCallback, NewQueuedItemsTimerInterval);
        }
        #region Hosted object registration/unregistration

        /// <summary>
        /// Creates a new real-time object and registers it with this domain. This method will generate the object
        /// and use the default constructor to instantiate it and return the instance, thus sacrificing ability to
        /// control which constructor is used. For control over how the class is accquired and instantiated, use a
        /// different method.
        /// </summary>
        /// <typeparam name="T">The class that will be instantiated.</typeparam>
        /// <returns>The new real-time object</returns>
        public T RegisterObject<T>() where T : RealTimeObject {
            T rtObj = (T)System.Activator.CreateInstance(typeof(T));
            RegisterObject(rtObj);

            return rtObj;
        }

        /// <summary>
        /// Registers a new real-time object with this domain. This method does not interally allow client access, that
        /// must be done by attaching an appropriate communicator.
        /// </summary>
        /// <param name="rtObj">The actual real-time object.</param>
        public virtual void RegisterObject(RealTimeObject rtObj) {
            using(EnterWriteLock()) {
                // Domain is managing the ID.
                rtObj.SetRealTimeHost(this, Interlocked.Increment(ref _hostedObjectIdCounter));

                this.AddObject(rtObj);
                // The creation transaction is queued under the same write lock as AddObject, so a
                // communicator attaching concurrently either sees the object in its domain state
                // or sees it in its cloned queue.
                this.EnqueueTransaction(new NewObjectTransaction(rtObj.GetState()));

                // We have to fire this here and not using the queued-events method because we want for
                // the object, right here and now, to be communicated to the client.
                this.OnObjectCreated(new RealTimeObjectCreatedEventArgs(rtObj));
            }
        }

        /// <summary>
        /// Disposes of a hosted object. This method is internal, and called only by instances of RealTimeObject.
        /// </summary>
        /// <param name="rtObj">The actual real-time object.</param>
        internal void DisposeObject(RealTimeObject rtObj) {
            // Avoid unnecessary network traffic.
            if(this.RemoveObject(rtObj.ID)) {
                // Only an object that was still registered produces a disposal transaction and
                // event, so repeated disposals send nothing.
                this.EnqueueTransaction(new ObjectDisposedTransaction(rtObj));

                // And invoke the event.
                this.OnObjectDisposed(new RealTimeObjectDisposedEventArgs(rtObj));
            }
        }
        #endregion

        #region Transaction Processing

        /// <summary>
        /// Enqueues a transaction onto the end of the transaction queue.
        /// </summary>
        /// <param name="txn">The transaction to queue.</param>
        internal void EnqueueTransaction(Transaction txn) {
            _txnQueue.Enqueue(txn);
            _newQueuedItemsTimer.Trigger();
        }

        /// <summary>
        /// Serializes a transaction into a message by way of a SerializationWriter object.
        /// </summary>
        /// <param name="writer">The object used for serialization.</param>
        /// <param name="txn">The transaction to serialize.</param>
        internal void SerializeTransaction(SerializationWriter writer, Transaction txn) {
            // The id byte comes first because the client reads it to choose the transaction type
            // before reading anything else.
            writer.WriteByte(txn.SerializationID);
            this.OnSerializeTransactionType(writer, txn);
            txn.Serialize(this, writer);
        }

        /// <summary>
        /// Called in response to the serialization of a transaction message to serialize the transaction's type.
        /// </summary>
        /// <param name="writer">The SerializationWriter object used for serialization.</param>
        /// <param name="txn">The transaction being serialized.</param>
        protected virtual void OnSerializeTransactionType(SerializationWriter writer,
                                                        Transaction txn) { }
        #endregion

        #region Object Instantiation Info Serialization

        /// <summary>
        /// Serializes the object instantiation info (the object type) into a
        /// serialization stream. This method is meant to be called automatically when the object communication system
        /// is instantiating a new object for the client.
        /// </summary>
        /// <param name="writer">The SerializationWriter object that is to be used for serialization.</param>
        /// <param name="rtObj">The RealTimeObject.</param>
        public virtual void SerializeObjectInstantiationInfo(SerializationWriter writer, RealTimeObject rtObj) {
            // Object type.
            writer.WriteSystemType(rtObj.GetType());
        }
        #endregion

        #region Change events

        /// <summary>
        /// Called when an object has been modified.
        /// </summary>
        /// <param name="rtObj">The modified RealTimeObject object.</param>
        internal override void SignalObjectChanged(RealTimeObject rtObj) {
            this.OnObjectChanged(new RealTimeObjectChangedEventArgs(rtObj));
        }

        /// <summary>
        /// Called when an object's related object has been modified.
        /// </summary>
        /// <param name="rtObjWithRelatedObjChange">The RealTimeObject whose related object was modified.</param>
        internal override void SignalRelatedObjectChanged(RealTimeObject rtObjWithRelatedObjChange) {
            this.OnRelatedObjectChanged(new RealTimeObjectRelatedObjectChangedEventArgs(rtObjWithRelatedObjChange));
        }
        #endregion

        /// <summary>
        /// Cleans up after object expiration.
        /// </summary>
        protected override void OnDispose() {
            base.OnDispose();

            try {
                lock(_communicators) {
                    foreach(RealTimeHostCommunicator communicator in _communicators) {
                        if(communicator != null) communicator.Disconnect();
                    }
                }
            }
            catch { }

            _communicatorWakeTimer.Dispose();
        }

        #region Client stream establishment and processing

        /// <summary>
        /// Attaches a client communicator to the host so that it can asynchronously process transactions for the host.
        /// The communicator can implement and detect processing completion, as well as connection failures, through
        /// its IsDisconnected member, which should be checked as frequently as possible.
        /// </summary>
        /// <param name="communicator">The client communicator.</param>
        public void AttachCommunicator(RealTimeHostCommunicator communicator) {
            if(this.IsDisposed) throw new ObjectDisposedException("this");

            // The domain is set before the background work starts, so the communicator already
            // knows its host when it is initialized.
            communicator.SetDomain(this);

            // Start communicating on a thread pool thread.
            if(!ThreadPool.QueueUserWorkItem(AttachCommunicatorBackground, communicator)) {
                // Bad idea to go any farther.
                throw new ApplicationException("Thread pool is full.");
            }
        }

        /// <summary>
        /// Attaches a client host stream to the host so that it can asynchronously process transactions for the host.
        /// </summary>
        /// <param name="stream">The client host stream communicator.</param>
        public void AttachCommunicator(Stream stream) {
            this.AttachCommunicator(new HostStreamCommunicator(stream));
        }

        /// <summary>
        /// Initializes an attached communicator with the current domain state and adds it to the processed communicators.
        /// </summary>
        /// <param name="state">A RealTimeHostCommunicator object</param>
        private void AttachCommunicatorBackground(object state) {
            RealTimeHostCommunicator communicator = (RealTimeHostCommunicator)state;
            try {
                TransactionQueue clonedTxnQueue = null;
                RealTimeDomain.DomainState domainState = null;

                // The queue copy and the domain snapshot are taken under one read lock so that no
                // transaction falls between them or appears in both.
                using(this.EnterReadLock()) {
                    // We need to synchronize these two bits.
                    clonedTxnQueue = new TransactionQueue(_txnQueue);
                    domainState = this.GetState();
                }

                communicator.Initialize(clonedTxnQueue);
                // The full domain state is sent first, before any queued transactions, so the
                // client has every object before applying changes to it.
                communicator.OnProcessHostTransaction(new DomainStateTransaction(domainState));

                communicator.OnHostTransactionsProcessed();
                communicator.ProcessHostTransactions(TimeSpan.Zero);

                lock(_communicators) {
                    _communicators.Add(communicator);
                }

                // If the host was disposed while attaching, the communicator may already be listed
                // after OnDispose disconnected the others, so it is disconnected here; cleanup
                // then drops it because it is disconnected.
                if(this.IsDisposed) throw new ObjectDisposedException("this");
            }
            catch {
                // Expire client.
                communicator.Disconnect();
            }
        }

        /// <summary>
        /// Delegate for triggering communicator processing callback in timer intervals
        /// </summary>
        /// <param name="state">The state object.</param>
        private void ProcessCommunicatorsTimerCallback(object state) {
            try {
                // Exceptions are swallowed because this runs on a timer thread, where an uncaught
                // exception would end the process.
                if(!this.IsDisposed) ProcessCommunicators();
            }
            catch { }
        }

        /// <summary>
        /// Processes communicators attached to this object, only on timers. This 
        /// is a simple round-robin thread-less processor.
        /// </summary>
        private void ProcessCommunicators() {
            try {
                if(!this.IsDisposed) {
                    // The list lock is held only while the next communicator is picked, not while
                    // it processes, so attaching and cleanup are not blocked by a slow
                    // communicator.
                    int index = 0;
                    RealTimeHostCommunicator communicator = GetNextCommunicator(ref index);

                    while(communicator != null && !this.IsDisposed) {
                        communicator.ProcessHostTransactions(CommunicatorProcessingWaitPeriod);

                        index++;
                        communicator = GetNextCommunicator(ref index);
                    }
                }
            }
            catch { }
            finally {
                // Cleanup runs even when processing failed, so disconnected communicators never
                // stay in the list.
                CleanUpCommunicators();
            }
        }

        /// <summary>
        /// Iterates "_communicators" and removes all disconnected communicators.
        /// </summary>
        private void CleanUpCommunicators() {
            lock(_communicators) {
                // Remove all non- or disconnected communicators from the list.
                for(int index = _communicators.Count - 1; index >= 0; index--) {
                    if(_communicators[index] == null || _communicators[index].IsDisconnected) _communicators.RemoveAt(index);
                }
            }
        }

        /// <summary>
        /// Gets the next connected communicator.
        /// </summary>
        /// <param name="index">The position in the array to start from.</param>
        /// <returns>The next communicator.</returns>
        private RealTimeHostCommunicator GetNextCommunicator(ref int index) {
            lock(_communicators) {
                while(true) {
                    // The index is advanced past null or disconnected entries and written back
                    // through the ref, so the caller continues from the right place.
                    if(index < _communicators.Count) {
                        RealTimeHostCommunicator communicator = _communicators[index];
                        if(communicator != null && !communicator.IsDisconnected) {
                            return communicator;
                        }

                        index++;
                        continue;
                    }
                    else {
                        return null;
                    }
                }
            }
        }
        #endregion
    }
}
