using System;
using System.Collections.Generic;
using System.Threading;
using ELBEFEN.Dravimex.Coms.Serialization;
using ELBEFEN.Dravimex.Coms.Serialization.BinarySerialization;

namespace ELBEFEN.Dravimex.Coms.ObjectModel.RealTimeSync {
    /// <summary>
    /// A client domain that remotely synchronizes with a RealTimeHost object.
    /// </summary>
    public class RealTimeClient : RealTimeDomain {
        // This is the default amount of time after which change events are processed and triggered.
        // Those that occur within this time of another change of the same object are grouped into
        // a single event.
        private static readonly TimeSpan DefaultChangeEventDelayInterval = 
            TimeSpan.FromMilliseconds(500);

        // Set and triggered when the domain state is received from the host.
        private RealTimeDomainEventHandler _domainStateReceived;

        // The RealTimeClient doesn't have to have it's own communicator, thus many of the
        // related members are required to check to see if there is a communicator before
        // preforming their assignments.
        private RealTimeClientCommunicator _communicator;

        // If the client has started already, for avoiding several attempts to start within the
        // life of the client domain.
        private TSBool _started;

        // Handles cached read events, for grouping multiple events that occur within a short
        // time timespan.
        private CachedAlerts _readCtx;

        /// <summary>
        /// Occurs when the initial domain state has been received from the client communicator.
        /// </summary>
        public event RealTimeDomainEventHandler DomainStateReceived {
            // Events with custom-defined implementation can only be modified in a thread-safe
            // manner using the add and remove keywords, if we want to allow thread access.
            add {
                // The add accessor swaps in a new combined delegate with a compare-and-swap loop,
                // so concurrent subscribers on other threads never lose each other's handler; the
                // loop retries whenever another thread changed the field between the read and the
                // exchange.
                RealTimeDomainEventHandler oldHandler;
                RealTimeDomainEventHandler newHandler = _domainStateReceived;
                do {
                    oldHandler = newHandler;
                    RealTimeDomainEventHandler combinedHandler = (RealTimeDomainEventHandler)Delegate.Combine(oldHandler, value);
                    newHandler = Interlocked.CompareExchange(ref _domainStateReceived, combinedHandler, oldHandler);
                }
                while (newHandler != oldHandler);
            }
            // Removal uses the same compare-and-swap loop as add. Delegate.Remove returns null
            // once the last handler is gone, which leaves the field null so
            // OnDomainStateReceivedEvent skips the call.
            remove {
                RealTimeDomainEventHandler oldHandler;
                RealTimeDomainEventHandler newHandler = _domainStateReceived;
                do {
                    oldHandler = newHandler;
                    RealTimeDomainEventHandler removedHandler = (RealTimeDomainEventHandler)Delegate.Remove(oldHandler, value);
                    newHandler = Interlocked.CompareExchange(ref _domainStateReceived, removedHandler, oldHandler);
                }
                while (newHandler != oldHandler);
            }
        }

        /// <summary>
        /// Creates a {@link RealTimeClient} without a communicator.
        /// </summary>
        protected RealTimeClient() : this(null) { }

        /// <summary>
        /// Creates a {@link RealTimeClient} associated with the provided communicator. The default
        /// change event delay interval is used for event caching.
        /// </summary>
        /// <param name="communicator">The associated communicator.</param>
        public RealTimeClient(RealTimeClientCommunicator communicator) : 
            this(communicator, DefaultChangeEventDelayInterval) { }

        /// <summary>
        /// Creates a {@link RealTimeClient} associated with the provided communicator and with
        /// the provided change event delay interval.
        /// </summary>
        /// <param name="communicator">The associated communicator.</param>
        /// <param name="changeEventDelayInterval">The duration used for caching and grouping
        /// events.</param>
        public RealTimeClient(RealTimeClientCommunicator communicator, TimeSpan changeEventDelayInterval) {
            // A null communicator is allowed; it leaves the client without a connection, and Start
            // and OnDispose check for that before using it.
            if(communicator != null) {
                communicator.SetDomain(this);
                _communicator = communicator;
            }

            // The event cache exists whether or not there is a communicator, because change
            // signals from objects are routed through it in both cases.
            _readCtx = new CachedAlerts(this, changeEventDelayInterval);
        }
        
        /// <summary>
        /// Starts client communication, if there is a communicator attached. This allows client
        /// and their communicator to connect and start communicating.
        /// </summary>
        public void Start() {
            // We only want to allow this call once.
            if(_started.ToggleValue(true)) {
                // Any failure to queue the background read, including a full thread pool, disposes
                // the client, since it could never receive data afterwards.
                try {
                    if(_communicator != null && !ThreadPool.QueueUserWorkItem(StartReadingBackground)) {
                        throw new ApplicationException("Thread pool is full.");
                    }
                }
                catch {
                    // Can't open the connection.
                    this.Dispose();
                }
            }
        }

        /// <summary>
        /// This runs on a thread pool thread; an exception escaping here would go unobserved, so
        /// the whole domain is disposed instead.
        /// </summary>
        private void StartReadingBackground(object state) {
            try {
                _communicator.OnStartReading();
            }
            catch {
                // Something went horribly wrong (for example security exception).
                // Just interrupt the client domain entirely rather than letting
                // exceptions propagate unnoticeably.
                this.Dispose();
            }
        }


        #region Transaction Processing

        // Serialization methods

        internal Transaction DeserializeTransaction(BinaryReader reader, byte serializationId) {
            // First, create the transaction.
            Transaction transaction = OnDeserializeTransactionType(reader, serializationId);

            // Then deserialize it.
            transaction.Deserialize(this, reader);

            return transaction;
        }

        /// <summary>
        /// Deserializes the type of a transaction from a serialized binary stream.
        /// </summary>
        /// <param name="reader">The BinaryReader from which to read serialized data.</param>
        /// <param name="serializationId">The serialization id of a transaction.</param>
        /// <returns>The deserialied Transaction object.</returns>
        protected virtual Transaction OnDeserializeTransactionType(BinaryReader reader,
                                                                    byte serializationId) {
            // These ids must match the serialization ids written by the host for each transaction
            // type; an unknown id stops deserialization with an exception rather than misreading
            // the rest of the stream.
            switch(serializationId) {
                case 1:
                return new DomainStateTransaction();

                case 2:
                return new NewObjectTransaction();

                case 3:
                return new ObjectDisposedTransaction();

                case 10:
                return new PropertyChangeTransaction();

                default:
                throw new InvalidOperationException("Invalid transaction serialization id.");
            }
        }

        // Transaction processing methods

        /// <summary>
        /// Processes an incoming transaction. This is called automatically by the 
        /// {@link RealTimeClientCommunicator} object when a transaction is received
        /// from a host.
        /// </summary>
        /// <param name="txn">A transaction to process.</param>
        protected internal virtual void ProcessTransaction(Transaction txn) {
            // Object state is applied under the write lock, but the events are only registered
            // with the cache after the lock is released, so handlers run later on the timer thread
            // and never while the lock is held.
            switch(txn.TransactionType) {
                case TransactionTypes.DomainState: {
                    DomainStateTransaction domainStateTxn = (DomainStateTransaction)txn;
                    using(EnterWriteLock()) {
                        // Set objects.
                        this.SetObjects(domainStateTxn.DeserializedObjects);

                        // Set states; needs to be done after all objects have been first set, so
                        // that any objects referenced in states can be resolved.
                        foreach(RealTimeObject.ObjectState state in domainStateTxn.DomainState.ObjectStates) {
                            // States are applied in a second pass after every object is
                            // registered, so a state that references another object can resolve it
                            // whatever order the objects arrived in.
                            state.Object.SetState(state);
                        }
                    }

                    // Fire event.
                    _readCtx.RegisterDomainStateReceived(domainStateTxn.DeserializedObjects.Values);
                }
                break;

                case TransactionTypes.NewObject: {
                    NewObjectTransaction newObjTxn = (NewObjectTransaction)txn;
                    // Skip all transactions on objects that come after they have been disposed.
                    newObjTxn.Object.SetState(newObjTxn.ObjectState);
                    // Setting the state can leave the object already disposed; such an object is
                    // neither added to the domain nor announced.
                    if(!newObjTxn.Object.IsDisposed) {
                        using(EnterWriteLock()) {
                            // Set prior to firing event, because it might use it.
                            this.AddObject(newObjTxn.Object);
                        }

                        // Fire event.
                        _readCtx.RegisterNewObject(newObjTxn.Object);
                    }
                }
                break;

                // A null object means the disposal refers to an object this client no longer
                // knows, so it is ignored as a duplicate.
                case TransactionTypes.ObjectDisposed: {
                    ObjectDisposedTransaction objDisposedTxn = (ObjectDisposedTransaction)txn;
                    // Skip all duplicate disposals.
                    if(objDisposedTxn.Object != null) {
                        using(EnterWriteLock()) {
                            // InternalDispose runs only when the object was actually still
                            // registered, so the same object is never disposed twice; the disposal
                            // event is registered either way.
                            if(this.RemoveObject(objDisposedTxn.Object.ID)) {
                                objDisposedTxn.Object.InternalDispose();
                            }
                        }

                        // Fire event.
                        _readCtx.RegisterDispose(objDisposedTxn.Object);
                    }
                }
                break;

                // Property changes and any other ObjectChangeTransaction subtypes end up here;
                // other unknown transaction types are dropped without effect.
                default: {
                    if(txn is ObjectChangeTransaction) {
                        ObjectChangeTransaction objChangeTxn = (ObjectChangeTransaction)txn;
                        // The object change serializer takes care of invoking the change
                        // events.
                        using(EnterWriteLock()) {
                            objChangeTxn.ProcessObjectChanges();
                        }
                    }
                }
                break;
            }
        }
        #endregion



        /// <summary>
        /// Deserializes an object instantiation that was sent by a host. This method deserializes
        /// the object type and then calls the CreateRealTimeObject (and not directly in order to
        /// avoid forcing child classes to have to check their inputs).
        /// </summary>
        /// <param name="reader">The reader holding the serialization data.</param>
        /// <returns>The new real-time object instance.</returns>
        public virtual RealTimeObject DeserializeObjectInstantiationInfo(SerializationReader reader) {
            // Object type.
            Type objType = reader.ReadSystemType();

            // The type name comes from the wire, so it must resolve to a concrete RealTimeObject
            // subtype before it is instantiated; anything else throws instead of creating an
            // arbitrary type.
            if(objType == null || !typeof(RealTimeObject).IsAssignableFrom(objType) || objType.IsAbstract) {
                throw new InvalidOperationException("Invalid real-time object type.");
            }

            return CreateRealTimeObject(objType);
        }

        /// <summary>
        /// Creates a RealTimeObject of a specific type. The type is recreated
        /// by deserializing the object instantiation info that is sent by the host.
        /// </summary>
        /// <param name="objType">The type of the object.</param>
        /// <returns>The new real-time object instance.</returns>
        protected virtual RealTimeObject CreateRealTimeObject(Type objType) {
            // The type must have a public parameterless constructor; otherwise
            // Activator.CreateInstance throws and deserialization of the object fails.
            return (RealTimeObject)Activator.CreateInstance(objType);
        }

        #region RealTimeObjectChange members

        /// <summary>
        /// On the client, change notifications are never raised at once; they go into the cache so
        /// that changes to the same object within the delay interval fire as one event.
        /// </summary>
        internal override void SignalObjectChanged(RealTimeObject rtObj) {
            // Fire event.
            _readCtx.RegisterChange(rtObj);
        }

        internal override void SignalRelatedObjectChanged(RealTimeObject rtObjWithRelatedObjChange) {
            // Fire event.
            _readCtx.RegisterRelatedObjectChange(rtObjWithRelatedObjChange);
        }
        #endregion


        #region Event triggering and disposing

        /// <summary>
        /// Triggers the {@link DomainStateReceived} event.
        /// </summary>
        /// <param name="e">The RealTimeDomainStateEventArgs object.</param>
        private void TriggerDomainStateReceivedEvent(RealTimeDomainStateEventArgs e) {
            OnDomainStateReceivedEvent(e);
        }
        /// <summary>
        /// Called when the DomainStateReceived event is fired. This can be overridden by only child classes.
        /// </summary>
        /// <param name="e">The RealTimeDomainStateEventArgs object.</param>
        protected virtual void OnDomainStateReceivedEvent(RealTimeDomainStateEventArgs e) {
            // The field is read twice; a handler removed on another thread between the check and
            // the call can leave it null at the moment it is invoked.
            if(_domainStateReceived != null) {
                _domainStateReceived(this, e);
            }
        }

        /// <summary>
        /// Disconnects the communicator, if any.
        /// </summary>
        protected override void OnDispose() {
            base.OnDispose();

            // Disconnect failures are swallowed so that disposal always completes.
            try {
                if(_communicator != null) _communicator.Disconnect();
            }
            catch { }
        }
        #endregion


        #region System.Get methods for remote objects

        /// <summary>
        /// Gets a list of RealTimeObjects that are currently associated with this {@link RealTimeDomain}.
        /// The returned collection is a snapshot clone, and does not reflect changes in the domain
        /// over time.
        /// </summary>
        /// <returns>A collection of type RealTimeObject.</returns>
        public IList<RealTimeObject> GetObjects() {
            IList<RealTimeObject> objects;
            using(EnterReadLock()) {
                objects = InternalGetObjects();
            }

            return objects;
        }

        /// <summary>
        /// Returns a list of RealTimeObjects that are currently associated with this
        /// {@link RealTimeDomain}. The returned collection is a snapshot clone, and does not
        /// reflect changes in the domain over time. This method does not internally establish 
        /// synchronization and should only be called from within a synchronized context.
        /// </summary>
        /// <returns>An IList of RealTimeObject.</returns>
        internal IList<RealTimeObject> InternalGetObjects() {
            // Copies the collection so callers can enumerate it after the lock is released without
            // seeing later changes.
            return new List<RealTimeObject>(this.Objects);
        }
        #endregion


        #region CachedAlerts helper class

        /// <summary>
        /// Manages and groups change events.
        /// </summary>
        private class CachedAlerts {
            /// <summary>
            /// Each flag records one kind of change seen for an object during the current interval;
            /// several can be set at once and ChangeInfo picks the one that wins.
            /// </summary>
            [Flags]
            private enum ChangeType {
                New = 1,
                Disposed = 2,
                Changed = 4,
                RelatedObjectChanged = 8
            }

            // The client domain that created this cache.
            private RealTimeClient _clientDomain;

            // All fired events that are pending and not-yet-fired, grouped by the id of the
            // firing object.
            private Dictionary<int, ChangeInfo> _changes;

            // The list of objects newly created, disposed, changed, or that have had a related
            // object changed.
            private List<EventArgs> _events;

            // Used to time the event grouping.
            private AutoResetTimer _eventTimer;

            // Used temporarily for moving the main event list for safe firing, in order to not
            // keep the lock over the event firings.
            private List<EventArgs> _tempEvents;

            /// <summary>
            /// Constructs a {@link CachedAlerts} object for a specific {@link RealTimeClient} with
            /// a specific grouping time.
            /// </summary>
            /// <param name="client">The parent {@link RealTimeDomain}.</param>
            /// <param name="eventTimeout">The grouping duration.</param>
            public CachedAlerts(RealTimeClient client, TimeSpan eventTimeout) {
                _clientDomain = client;
                _changes = new Dictionary<int, ChangeInfo>();
                _events = new List<EventArgs>();

                // The timer is re-triggered by every registration, so events fire the configured
                // interval after activity; with the default that is 500 ms.
                _eventTimer = new AutoResetTimer(new TimerCallback(TriggerEventsCallback), eventTimeout);
            }

            #region Event Registration

            /// <summary>
            /// Registers the event for being fired.
            /// </summary>
            /// <param name="rtObj">The new {@link RealTimeObject}</param>
            public void RegisterNewObject(RealTimeObject rtObj) {
                // Lock so that events are processed in a sort of FIFO manner and to keep the
                // event list valid.

                lock(_changes) {
                    // The per-object entry and the event list are updated together under the same
                    // lock, so an object keeps exactly one slot in the list for the current batch.
                    ChangeInfo info = GetInfo(rtObj);
                    info.UpdateEvent(ChangeType.New, _events);
                }

                ResetTimer();
            }

            /// <summary>
            /// Registers the event for being fired.
            /// </summary>
            /// <param name="rtObj">The {@link RealTimeObject} that has changed.</param>
            public void RegisterChange(RealTimeObject rtObj) {
                // Refer to RegisterNewObject for an explanation on the lock.
                lock(_changes) {
                    ChangeInfo info = GetInfo(rtObj);
                    info.UpdateEvent(ChangeType.Changed, _events);
                }

                ResetTimer();
            }

            /// <summary>
            /// Registers the event for being fired.
            /// </summary>
            /// <param name="rtObjWithRelatedObjChange">The {@link RealTimeObject} with a changed
            /// related object.</param>
            public void RegisterRelatedObjectChange(RealTimeObject rtObjWithRelatedObjChange) {
                // Refer to RegisterNewObject for an explanation on the lock.
                lock(_changes) {
                    ChangeInfo info = GetInfo(rtObjWithRelatedObjChange);
                    info.UpdateEvent(ChangeType.RelatedObjectChanged, _events);
                }

                ResetTimer();
            }

            /// <summary>
            /// Registers the event for being fired.
            /// </summary>
            /// <param name="rtObj">The disposed {@link RealTimeObject}.</param>
            public void RegisterDispose(RealTimeObject rtObj) {
                // Refer to RegisterNewObject for an explanation on the lock.
                lock(_changes) {
                    ChangeInfo info = GetInfo(rtObj);
                    info.UpdateEvent(ChangeType.Disposed, _events);
                }

                ResetTimer();
            }

            /// <summary>
            /// Registers the event for being fired.
            /// </summary>
            /// <param name="objects">The {@link RealTimeObject}s that were received as the domain
            /// state.</param>
            public void RegisterDomainStateReceived(IList<RealTimeObject> objects) {
                // Refer to RegisterNewObject for an explanation on the lock.
                lock(_changes) {
                    // Domain state events bypass the per-object grouping; every received state
                    // adds its own event.
                    _events.Add(new RealTimeDomainStateEventArgs(objects));
                }

                ResetTimer();
            }

            /// <summary>
            /// Returns a ChangeInfo object for a specific RealTimeObject.
            /// </summary>
            /// <param name="rtObj">The RealTimeObject to retrieve info for.</param>
            /// <returns>A ChangeInfo object.</returns>
            private ChangeInfo GetInfo(RealTimeObject rtObj) {
                ChangeInfo result;
                // Entries are keyed by object ID, so two object instances sharing an ID share a
                // single grouped event.
                if(!_changes.TryGetValue(rtObj.ID, out result)) {
                    result = new ChangeInfo(rtObj);
                    _changes[rtObj.ID] = result;
                }

                return result;
            }

            /// <summary>
            /// Triggers the timer that causes the cached events to be fired.
            /// </summary>
            private void ResetTimer() {
                _eventTimer.Trigger();
            }
            #endregion

            #region Event Triggering and Firing

            /// <summary>
            /// Called when the event keeping timer expires.
            /// </summary>
            /// <param name="state">The state object (not used).</param>
            private void TriggerEventsCallback(object state) {
                // Copy the events to a temporary place ASAP to release the lock.
                lock(_changes) {
                    // The batch is moved out and both collections cleared inside the lock;
                    // handlers then run outside it, so new registrations made by handlers start a
                    // fresh batch instead of blocking.
                    if(_tempEvents == null) {
                        _tempEvents = new List<EventArgs>(_events);
                    }
                    else {
                        _tempEvents.AddRange(_events);
                    }

                    _changes.Clear();
                    _events.Clear();
                }

                // A failing handler is swallowed so that the remaining events of the batch still
                // fire.
                foreach(EventArgs e in _tempEvents) {
                    try {
                        if(e is RealTimeDomainStateEventArgs) {
                            _clientDomain.TriggerDomainStateReceivedEvent((RealTimeDomainStateEventArgs)e);
                        }
                        else if(e is RealTimeObjectCreatedEventArgs) {
                            _clientDomain.OnObjectCreated((RealTimeObjectCreatedEventArgs)e);
                        }
                        else if(e is RealTimeObjectDisposedEventArgs) {
                            _clientDomain.OnObjectDisposed((RealTimeObjectDisposedEventArgs)e);
                        }
                        else if(e is RealTimeObjectChangedEventArgs) {
                            _clientDomain.OnObjectChanged((RealTimeObjectChangedEventArgs)e);
                        }
                        else if(e is RealTimeObjectRelatedObjectChangedEventArgs) {
                            _clientDomain.OnRelatedObjectChanged((RealTimeObjectRelatedObjectChangedEventArgs)e);
                        }
                    }
                    catch { }
                }

                // The temporary list is reused across callbacks; clearing it stops the same events
                // from firing again next time.
                _tempEvents.Clear();
            }
            #endregion

            #region ChangeInfo helper class

            // Stores information about an object's events.
            private class ChangeInfo {
                public readonly RealTimeObject Object;

                private ChangeType _changes;

                /// <summary>
                /// Index of this object's single event in the batch list, or -1 before one is
                /// added; it stays valid because the list is only appended to or overwritten in
                /// place until it is cleared.
                /// </summary>
                private int _eventListIndex = -1;

                /// <summary>
                /// Creates a {@link ChangeInfo} object for a specific {@link RealTimeObject}.
                /// </summary>
                /// <param name="rtObj">The {@link RealTimeObject}.</param>
                public ChangeInfo(RealTimeObject rtObj) {
                    this.Object = rtObj;
                }

                /// <summary>
                /// Updates the event list to ensure that only one event fires per {@link RealTimeObject}
                /// within a certain time interval.
                /// </summary>
                /// <param name="changeType">The type of change the event is issued for.</param>
                /// <param name="eventList">The list to keep track of all events.</param>
                public void UpdateEvent(ChangeType changeType, List<EventArgs> eventList) {
                    // If the _changes accurately represent what we've registered already, then 
                    // there's not much of an update to do.
                    ChangeType withTypeChanges = _changes | changeType;
                    // Nothing happens when the flag was already set, so repeated changes of one
                    // kind cost no extra work.
                    if(withTypeChanges != _changes) {
                        _changes = withTypeChanges;

                        // Disposals require changes in the order of firing, and precedent to all
                        // other event types.
                        if((_changes & ChangeType.Disposed) == ChangeType.Disposed) {
                            // Priority is Disposed, then New, then Changed, then
                            // RelatedObjectChanged. For example, New followed by Changed keeps the
                            // created event, while a later Disposed replaces it in the same slot,
                            // keeping the object's first position in the firing order.
                            if(_eventListIndex == -1) {
                                _eventListIndex = eventList.Count;
                                eventList.Add(new RealTimeObjectDisposedEventArgs(this.Object));
                            }
                            else if(!(eventList[_eventListIndex] is RealTimeObjectDisposedEventArgs)) {
                                eventList[_eventListIndex] = new RealTimeObjectDisposedEventArgs(this.Object);
                            }

                            // Can't overwrite the disposal with any other event for this object,
                        }
                            // and creation comes before all other types.
                        else if((_changes & ChangeType.New) == ChangeType.New) {
                            if(_eventListIndex == -1) {
                                _eventListIndex = eventList.Count;
                                eventList.Add(new RealTimeObjectCreatedEventArgs(this.Object));
                            }
                            else if(!(eventList[_eventListIndex] is RealTimeObjectCreatedEventArgs)) {
                                eventList[_eventListIndex] = new RealTimeObjectCreatedEventArgs(this.Object);
                            }

                            // Can't overwrite the new object event with any other event for this
                        }
                            // object.
                        else if((_changes & ChangeType.Changed) == ChangeType.Changed) {
                            if(_eventListIndex == -1) {
                                _eventListIndex = eventList.Count;
                                eventList.Add(new RealTimeObjectChangedEventArgs(this.Object));
                            }
                            else if(!(eventList[_eventListIndex] is RealTimeObjectChangedEventArgs)) {
                                eventList[_eventListIndex] = new RealTimeObjectChangedEventArgs(this.Object);
                            }
                        }
                            // Can't overwrite the object change event with the related object change event.
                        else if((_changes & ChangeType.RelatedObjectChanged) == ChangeType.RelatedObjectChanged) {
                            if(_eventListIndex == -1) {
                                _eventListIndex = eventList.Count;
                                eventList.Add(new RealTimeObjectRelatedObjectChangedEventArgs(this.Object));
                            }
                            else if(!(eventList[_eventListIndex] is RealTimeObjectRelatedObjectChangedEventArgs)) {
                                eventList[_eventListIndex] = new RealTimeObjectRelatedObjectChangedEventArgs(this.Object);
                            }
                        }
                    }
                }
            }
            #endregion
        }
        #endregion
    }

    #region Event Args

    /// <summary>
    /// The base class for all RealTimeObject-related events.
    /// </summary>
    public abstract class RealTimeObjectEventArgs : EventArgs {
        public readonly RealTimeObject Object;

        /// <summary>
        /// Creates a new RealTimeObjectEventArgs object.
        /// </summary>
        /// <param name="rtObj">The RealTimeObject</param>
        public RealTimeObjectEventArgs(RealTimeObject rtObj) {
            this.Object = rtObj;
        }
    }

    /// <summary>
    /// EventArgs class for object creation events.
    /// </summary>
    public class RealTimeObjectCreatedEventArgs : RealTimeObjectEventArgs {
        /// <summary>
        /// Creates a new RealTimeObjectCreatedEventArgs object.
        /// </summary>
        /// <param name="rtObj">The RealTimeObject</param>
        public RealTimeObjectCreatedEventArgs(RealTimeObject rtObj) : base(rtObj) { }
    }

    /// <summary>
    /// EventArgs class for object change events.
    /// </summary>
    public class RealTimeObjectChangedEventArgs : RealTimeObjectEventArgs {
        /// <summary>
        /// Creates a new RealTimeObjectChangedEventArgs object.
        /// </summary>
        /// <param name="rtObj">The RealTimeObject</param>
        public RealTimeObjectChangedEventArgs(RealTimeObject rtObj) : base(rtObj) { }
    }

    /// <summary>
    /// EventArgs class for object disposal events.
    /// </summary>
    public class RealTimeObjectDisposedEventArgs : RealTimeObjectEventArgs {
        /// <summary>
        /// Creates a new RealTimeObjectDisposedEventArgs object.
        /// </summary>
        /// <param name="rtObj">The RealTimeObject</param>
        public RealTimeObjectDisposedEventArgs(RealTimeObject rtObj) : base(rtObj) { }
    }

    /// <summary>
    /// EventArgs class for object change events due to related object changes.
    /// </summary>
    public class RealTimeObjectRelatedObjectChangedEventArgs : RealTimeObjectEventArgs {
        /// <summary>
        /// Creates a new RealTimeObjectRelatedObjectChangedEventArgs object.
        /// </summary>
        /// <param name="rtObj">The RealTimeObject</param>
        public RealTimeObjectRelatedObjectChangedEventArgs(RealTimeObject rtObj)
            : base(rtObj) { }
    }

    /// <summary>
    /// EventArgs class for domain state events.
    /// </summary>
    public class RealTimeDomainStateEventArgs : EventArgs {
        public readonly IList<RealTimeObject> Objects;

        /// <summary>
        /// Creates a new RealTimeDomainStateEventArgs object.
        /// </summary>
        /// <param name="objects">The list of RealTimeObject type objects.</param>
        public RealTimeDomainStateEventArgs(IList<RealTimeObject> objects) {
            this.Objects = objects;
        }
    }

    #endregion
}
