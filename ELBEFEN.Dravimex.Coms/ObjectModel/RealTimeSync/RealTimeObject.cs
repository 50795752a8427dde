using System;
using System.Collections.Generic;
using System.Threading;
using ELBEFEN.Dravimex.Coms.Serialization;

namespace ELBEFEN.Dravimex.Coms.ObjectModel.RealTimeSync
{
    /// <summary>
    /// Represents an object within a host/client domain.
    /// </summary>
    public class RealTimeObject : IDisposable
    {
        private RealTimeDomain _domain;
        private int _id;
        private bool _disposed;
        private Timer _disposeTimer;
        private PropertyCollection _properties;
        private List<RealTimeObject> _referencesToThis;
        private ReaderWriterLock _updateLock;

        #region Object Initialization

        /// <summary>
        /// Initializes a new instance of the <see cref="RealTimeObject"/> class.
        /// </summary>
        protected RealTimeObject() { _properties = new PropertyCollection(); }

        internal int ID { get { return _id; } }

        /// <summary>
        /// Gets the object id within any <see cref="RealTimeDomain"/>.
        /// </summary>
        public int ObjectID { get { return _id; } }

        /// <summary>
        /// Gets the <see cref="RealTimeDomain"/> for this object.
        /// </summary>
        public RealTimeDomain Domain { get { return _domain; } }

        /// <summary>
        /// Gets the <see cref="RealTimeHost"/> if the domain is actually a <see cref="RealTimeHost"/>.
        /// </summary>
        public RealTimeHost HostDomain { get { return _domain as RealTimeHost; } }

        /// <summary>
        /// Gets the <see cref="RealTimeClient"/> if the domain is actually a <see cref="RealTimeClient"/>.
        /// </summary>
        public RealTimeClient ClientDomain { get { return _domain as RealTimeClient; } }

        internal void SetRealTimeHost(RealTimeHost host, int id)
        {
            // Properties are told about the host before the domain is set, so an object property
            // can register its referenced object first; if that throws, this object stays unbound.
            OnRegisteringWithHost(host);
            SetRealTimeDomain(host, id);
        }

        internal void SetRealTimeClient(RealTimeClient client, int id) { SetRealTimeDomain(client, id); }

        private void SetRealTimeDomain(RealTimeDomain domain, int id)
        {
            // Binding to a domain happens at most once: the compare-exchange lets only the first
            // caller win, and any later or racing call throws instead of moving the object to a
            // second domain.
            if (Interlocked.CompareExchange(ref _domain, domain, null) != null)
                throw new InvalidOperationException("The object has already been assigned to a real time domain.");
            _id = id;
            // From here on every read or write lock on this object goes through the domain's
            // shared lock, so all objects in one domain are guarded by one lock.
            _updateLock = domain.Lock;
        }

        /// <summary>
        /// Called when registering with a host to allow the host to provide custom data.
        /// </summary>
        /// <param name="host">The host.</param>
        protected virtual void OnRegisteringWithHost(RealTimeHost host)
        {
            foreach (RealTimeProperty prop in _properties)
                prop.OnOwnerRegisteringWithHost(host);
        }

        #endregion Object Initialization

        #region Properties

        /// <summary>
        /// Adds a property to the object.
        /// </summary>
        /// <param name="id">The id.</param>
        /// <param name="property">The property.</param>
        /// <exception cref="InvalidOperationException">Thrown if called after initialization.</exception>
        protected void AddProperty(int id, RealTimeProperty property)
        {
            // Properties must be added before the object joins a domain, because property ids are
            // how serialized state finds its target on the other side.
            if (_domain != null) throw new InvalidOperationException("Properties may only be added during initialization.");
            _properties.InternalAdd(id, property);
            // If the property already has an owner, SetOwner throws after the id is already in the
            // collection, leaving the id in place.
            property.SetOwner(this, id);
        }

        /// <summary>
        /// Gets the properties that belong to this object.
        /// </summary>
        public PropertyCollection Properties { get { return _properties; } }

        /// <summary>
        /// Called when one or more of the properties for the object have been changed.
        /// </summary>
        public void ObjectChanged()
        {
            if (Domain == null)
                return;
            Domain.SignalObjectChanged(this);
            // Objects that reference this one are only walked when such references exist, so an
            // object nobody points at signals just itself.
            if (_referencesToThis != null)
            {
                // The dictionary works as a visited set, so a cycle such as A referencing B and B
                // referencing A ends after each object is signalled once.
                Dictionary<RealTimeObject, RealTimeObject> processed = new Dictionary<RealTimeObject, RealTimeObject>();
                RelatedObjectChanged(processed);
            }
        }

        private void RelatedObjectChanged(Dictionary<RealTimeObject, RealTimeObject> processedObjects)
        {
            // Marking this object before walking its referrers stops the walk from returning to it
            // through a cycle.
            processedObjects[this] = this;
            if (_referencesToThis == null)
                return;

            foreach (RealTimeObject related in _referencesToThis)
            {
                if (processedObjects.ContainsKey(related))
                    continue;
                if (Domain != null)
                    Domain.SignalRelatedObjectChanged(related);
                related.RelatedObjectChanged(processedObjects);
            }
        }

        #endregion Properties

        #region Serialization

        /// <summary>
        /// Creates an instance of <see cref="ObjectState"/> to be used to get or set the serialized state of an object.
        /// </summary>
        protected virtual ObjectState CreateObjectStateInstance() { return new ObjectState(this); }

        /// <summary>
        /// Gets the serialized state of the object.
        /// </summary>
        /// <returns></returns>
        protected internal virtual ObjectState GetState()
        {
            ObjectState objState = CreateObjectStateInstance();
            objState.ObjectDisposed = _disposed;

            // The array is sized from the property count and filled in id order, since the
            // collection is a sorted list.
            objState.PropertyState = new RealTimeProperty.PropertyState[_properties.Count];
            int i = 0;
            foreach (RealTimeProperty prop in _properties.Values)
            {
                objState.PropertyState[i] = prop.GetState();
                i++;
            }
            return objState;
        }

        /// <summary>
        /// Sets the serialized state of the object.
        /// </summary>
        /// <param name="objState">State of the object.</param>
        protected internal virtual void SetState(ObjectState objState)
        {
            // Disposal only ever moves one way here: a state that is not disposed never clears the
            // flag.
            if (objState.ObjectDisposed)
                _disposed = true;

            for (int i = 0; i < objState.PropertyState.Length; i++)
            {
                RealTimeProperty.PropertyState state = objState.PropertyState[i];
                // Each state is matched to its property by id; an id this object lacks throws from
                // the sorted list lookup.
                _properties[state.Property.PropertyID].SetState(state);
            }
        }

        /// <summary>
        /// Serializes the object state.
        /// </summary>
        /// <param name="writer">The writer.</param>
        /// <param name="state">The state.</param>
        protected internal virtual void SerializeState(SerializationWriter writer, ObjectState state)
        {
            writer.WriteBoolean(state.ObjectDisposed);
            // The wire layout is the disposed flag, the count, then an id and its value for each
            // property, and DeserializeState must read it back in that same order.
            writer.WritePositiveInteger(state.PropertyState.Length);
            foreach (RealTimeProperty.PropertyState propState in state.PropertyState)
            {
                writer.WritePositiveInteger(propState.Property.PropertyID);
                propState.Property.SerializeState(writer, propState);
            }
        }

        /// <summary>
        /// Deserializes the object state.
        /// </summary>
        /// <param name="reader">The reader.</param>
        protected internal virtual ObjectState DeserializeState(SerializationReader reader)
        {
            ObjectState objState = CreateObjectStateInstance();
            objState.ObjectDisposed = reader.ReadBoolean();
            int propCount = reader.ReadPositiveInteger();
            objState.PropertyState = new RealTimeProperty.PropertyState[propCount];
            for (int i = 0; i < propCount; i++)
            {
                int propertyID = reader.ReadPositiveInteger();
                // The id read from the stream picks the property that reads the next bytes, so
                // both sides must declare the same properties under the same ids.
                RealTimeProperty property = _properties[propertyID];
                RealTimeProperty.PropertyState propertyState = property.DeserializeState(reader);
                objState.PropertyState[i] = propertyState;
            }
            return objState;
        }

        #endregion Serialization

        #region Object Management

        /// <summary>
        /// Permenantly disposes the object.
        /// </summary>
        public void Dispose()
        {
            // The disposed check runs under the write lock, so two racing calls dispose the object
            // only once.
            using (EnterWriteLock()) if (!_disposed)
                    InternalDispose();
        }

        internal void InternalDispose()
        {
            try
            {
                // The flag is set before OnDispose runs, so the object counts as disposed even if
                // the override throws.
                _disposed = true;
                OnDispose();
            }
            catch
            {
            }
            finally
            {
                // Removal from the host runs in the finally block, so it still happens when
                // OnDispose fails.
                if (HostDomain != null)
                    HostDomain.DisposeObject(this);
            }
        }

        /// <summary>
        /// Called when the object is being disposed.
        /// </summary>
        protected virtual void OnDispose() { }

        /// <summary>
        /// Gets a value indicating whether this  <see cref="RealTimeObject"/> is disposed.
        /// </summary>
        protected internal bool IsDisposed { get { return _disposed; } }

        /// <summary>
        /// Set the disposal timer to dispose this object after the specified amount of time has been ellapsed.
        /// </summary>
        protected void SetDisposeTimer(TimeSpan disposeAfterEllapsed)
        {
            using (EnterReadLock())
            {
                // Only the first call starts a timer; later calls leave the first deadline in
                // place.
                if (_disposeTimer == null)
                    _disposeTimer = new Timer(DisposeTimerEllapsed, null, disposeAfterEllapsed, TimeSpan.FromMilliseconds(-1));
            }
        }

        /// <summary>
        /// Errors are swallowed because this runs on a thread-pool timer thread, where an unhandled
        /// exception would end the process.
        /// </summary>
        private void DisposeTimerEllapsed(object state)
        {
            try { Dispose(); _disposeTimer.Dispose(); }
            catch { }
        }

        /// <summary>
        /// Allows a thread to enter a read lock on this object.
        /// NOTE: It is recommended to use <code>using (EnterReadLock())</code> so the lock doesn't stick around longer than needed.
        /// </summary>
        protected internal IDisposable EnterReadLock()
        {
            // Before the object joins a domain there is no lock, so a no-op lock is handed out and
            // callers can always use a using block.
            if (_updateLock == null)
                return ReaderWriterLock.NullLock;
            return _updateLock.EnterReadLock();
        }

        /// <summary>
        /// Allows a thread to enter an upgradeable read lock on this object.
        /// NOTE: It is recommended to use <code>using (EnterUpgradeableReadLock())</code> so the lock doesn't stick around longer than needed.
        /// </summary>
        protected internal ReaderWriterLock.IUpgradeableReadLockContext EnterUpgradeableReadLock()
        {
            if (_updateLock == null)
                return ReaderWriterLock.NullLock;
            return _updateLock.EnterUpgradeableReadLock();
        }

        /// <summary>
        /// Allows a thread to enter a write lock on this object.
        /// NOTE: It is recommended to use <code>using (EnterWriteLock())</code> so the lock doesn't stick around longer than needed.
        /// </summary>
        protected internal IDisposable EnterWriteLock()
        {
            if (_updateLock == null)
                return ReaderWriterLock.NullLock;
            return _updateLock.EnterWriteLock();
        }

        #endregion Object Management

        #region Circular Reference Detection

        /// <summary>
        /// The list holds distinct referrers, so the same owner adding itself twice is only stored
        /// once.
        /// </summary>
        internal void AddReference(RealTimeObject objectThatReferencesThis)
        {
            if (_referencesToThis == null)
                _referencesToThis = new List<RealTimeObject>();

            if (!_referencesToThis.Contains(objectThatReferencesThis))
                _referencesToThis.Add(objectThatReferencesThis);
        }

        internal void RemoveReference(RealTimeObject objectThatUsedToReferencesThis)
        {
            if (_referencesToThis == null)
                return;
            _referencesToThis.Remove(objectThatUsedToReferencesThis);
        }

        #endregion Circular Reference Detection

        public class ObjectState
        {
            public readonly RealTimeObject Object;
            internal bool ObjectDisposed;
            internal RealTimeProperty.PropertyState[] PropertyState;

            public ObjectState(RealTimeObject rtObj) { Object = rtObj; }
        }

        /// <summary>
        /// The collection is read-only to outside callers; ICollection's add, clear and remove
        /// throw, and only InternalAdd fills it.
        /// </summary>
        public class PropertyCollection : ICollection<RealTimeProperty>
        {
            /// <summary>
            /// A sorted list keeps properties in id order, so enumeration and serialization order
            /// are the same on every side.
            /// </summary>
            private SortedList<int, RealTimeProperty> _properties;

            public PropertyCollection() { _properties = new SortedList<int, RealTimeProperty>(); }

            internal void InternalAdd(int id, RealTimeProperty property) { _properties.Add(id, property); }
            internal IList<RealTimeProperty> Values { get { return _properties.Values; } }

            #region ICollection<RealTimeProperty> Members

            public bool Contains(RealTimeProperty item) { return _properties.ContainsValue(item); }
            public bool Contains(int propertyId) { return _properties.ContainsKey(propertyId); }

            public int Count { get { return _properties.Count; } }

            #endregion ICollection<RealTimeProperty> Members

            #region IEnumerable<RealTimeProperty> Members

            public IEnumerator<RealTimeProperty> GetEnumerator() { return _properties.Values.GetEnumerator(); }

            #endregion IEnumerable<RealTimeProperty> Members

            public RealTimeProperty this[int propertyId] { get { return _properties[propertyId]; } }

            void ICollection<RealTimeProperty>.Add(RealTimeProperty item) { throw new NotSupportedException(); }

            void ICollection<RealTimeProperty>.Clear() { throw new NotSupportedException(); }

            void ICollection<RealTimeProperty>.CopyTo(RealTimeProperty[] array, int arrayIndex) { _properties.Values.CopyTo(array, arrayIndex); }

            bool ICollection<RealTimeProperty>.IsReadOnly { get { return true; } }

            bool ICollection<RealTimeProperty>.Remove(RealTimeProperty item) { throw new NotSupportedException(); }

            System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator() { return _properties.Values.GetEnumerator(); }
        }
    }
}
