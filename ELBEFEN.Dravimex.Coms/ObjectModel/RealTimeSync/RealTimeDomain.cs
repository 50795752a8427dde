namespace ELBEFEN.Dravimex.Coms.ObjectModel.RealTimeSync {
    using System;
    using System.Linq;
    using System.Threading;
    using System.Collections.Generic;

	/// <summary>Represents a domain of real-time objects.</summary>
	public abstract class RealTimeDomain: IDisposable {

		private ReaderWriterLock _lock;

		// A dictionary is sufficient and more efficient, but unfortunately we need the sortedness so we can always maintain the order in lists of uninitialized known peers.
		// This ensures that all peers store all previously disposed objects in the same order so that we can propagate all changes the moment another reference to a disposed
		// object makes the object restore (to be disposed and removed when that last reference is removed, of course)
		private SortedList<int, RealTimeObject> _objects;

		private TSBool _disposed;

		public event RealTimeObjectEventHandler ObjectCreated;
		public event RealTimeObjectEventHandler ObjectDisposed;
		public event RealTimeObjectEventHandler ObjectChanged;
		public event RealTimeObjectEventHandler RelatedObjectChanged;
		public event EventHandler Disposed;

		internal abstract void SignalObjectChanged(RealTimeObject rtObj);
		internal abstract void SignalRelatedObjectChanged(RealTimeObject rtObjWithRelatedObjChange);

		/// <summary>Initializes a new instance of the <see cref="RealTimeDomain" /> class.</summary>
		protected RealTimeDomain() {
			_objects = new SortedList<int, RealTimeObject>();
			_lock = new ReaderWriterLock();
		}

		/// <summary>
		/// Throws if the ID is already present.
		/// </summary>
		internal void AddObject(RealTimeObject rtObj) {
			_objects.Add(rtObj.ID, rtObj);
		}
		/// <summary>
		/// Replaces the whole set without copying it; the caller's list becomes the domain's.
		/// </summary>
		internal void SetObjects(SortedList<int, RealTimeObject> objects) {
			_objects = objects;
		}
		internal bool RemoveObject(int id) {
			return _objects.Remove(id);
		}
		internal bool RemoveObject(int id, out RealTimeObject rtObj) {
			// rtObj is null when the ID is missing, and the result is then false.
			return _objects.TryGetValue(id, out rtObj) && _objects.Remove(id); // if key exists, out rtObj assigned value in dictionary, otherwise value remains null.
		}
		internal RealTimeObject InternalGetObject(int id) {
			// ID 0 never maps to an object.
			if (id == 0)
				return null;

			RealTimeObject rtObj;
			if (_objects.TryGetValue(id, out rtObj))
				return rtObj;
			return null;
		}

		/// <summary>Gets the Real-Time Object under this domain that has the specified ID, or returns null if that object is not found.</summary>
		public RealTimeObject GetObject(int objectId) {
			RealTimeObject rtObj;
			// InternalGetObject takes no lock; this wrapper holds the read lock around it.
			using (EnterReadLock()) {
				rtObj = InternalGetObject(objectId);
			}
			return rtObj;
		}

		internal DomainState GetState() {
			return new DomainState(this);
		}

		/// <summary>
		/// Live view of the values, not a copy; enumerate it only while holding the lock.
		/// </summary>
		internal IList<RealTimeObject> Objects {
			get {
				return _objects.Values;
			}
		}

		internal ReaderWriterLock Lock {
			get {
				return _lock;
			}
		}

		protected internal IDisposable EnterReadLock() {
			return _lock.EnterReadLock();
		}
		protected internal IDisposable EnterWriteLock() {
			return _lock.EnterWriteLock();
		}

		protected bool IsDisposed {
			get {
				return _disposed.Value;
			}
		}

		public void Dispose() {
			// ToggleValue returns true only for the call that changes the flag, so the disposal
			// work runs once.
			if (_disposed.ToggleValue(true)) {
				try {
					// Errors from OnDispose are swallowed, and the Disposed event is still raised.
					OnDispose();
				}
				catch { /* Do not throw exceptions during dispose */ }
				finally {
					try {
						if (Disposed != null) {
							Disposed(this, EventArgs.Empty);
						}
					}
					catch { /* Do not throw exceptions during dispose */ }
				}
			}
		}
		protected virtual void OnDispose() {
			return;
		}

		protected internal virtual void OnObjectCreated(RealTimeObjectCreatedEventArgs e) {
			if (ObjectCreated != null) {
				ObjectCreated(this, e);
			}
		}
		protected internal virtual void OnObjectDisposed(RealTimeObjectDisposedEventArgs e) {
			if (ObjectDisposed != null) {
				ObjectDisposed(this, e);
			}
		}
		protected internal virtual void OnObjectChanged(RealTimeObjectChangedEventArgs e) {
			if (ObjectChanged != null) {
				ObjectChanged(this, e);
			}
		}
		protected internal virtual void OnRelatedObjectChanged(RealTimeObjectRelatedObjectChangedEventArgs e) {
			if (RelatedObjectChanged != null) {
				RelatedObjectChanged(this, e);
			}
		}

		internal class DomainState {
			public readonly RealTimeObject.ObjectState[] ObjectStates;

			internal DomainState(int objectCount) {
				ObjectStates = new RealTimeObject.ObjectState[objectCount];
			}
			/// <summary>
			/// Takes no lock; callers must hold one so the count cannot change while the array is
			/// filled.
			/// </summary>
			internal DomainState(RealTimeDomain domain): this(domain._objects.Count) {
				int i = 0;
				foreach (RealTimeObject rtObj in domain._objects.Values) {
					ObjectStates[i] = rtObj.GetState();
					i++;
				}
			}
		}
	}
}
