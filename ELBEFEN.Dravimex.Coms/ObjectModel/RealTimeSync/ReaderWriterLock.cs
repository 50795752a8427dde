/*
 * Wraps a recursive ReaderWriterLockSlim and returns disposable contexts, so callers can release a
 * lock with a using block. Each lock instance builds one context per mode up front and returns
 * that same instance on every entry. The upgradeable context records whether it was upgraded, so
 * that Dispose also leaves write mode. NullLock offers the same interface with no locking.
 */
namespace ELBEFEN.Dravimex.Coms.ObjectModel.RealTimeSync {
	using System;
	using ELBEFEN.Dravimex.Coms.Threading;
	
	/// <summary>Represents a lock which manages read-only and write access to a resource.</summary>
	public class ReaderWriterLock {

		private ReadLockContext _readLockContext;
		private UpgradeableReadLockContext _upgradeableReadLockContext;
		private WriteLockContext _writeLockContext;

		/// <summary>Initializes a new instance of the <see cref="ReaderWriterLock" /> class.</summary>
		public ReaderWriterLock() {
			_readLockContext = new ReadLockContext(this);
			_upgradeableReadLockContext = new UpgradeableReadLockContext(this);
			_writeLockContext = new WriteLockContext(this);
		}

		/// <summary>Enters read mode.</summary>
		public IDisposable EnterReadLock() {
			_rwLock.EnterReadLock();
			// Each Dispose of the returned context exits one read entry, so every entry needs
			// exactly one Dispose.
			return _readLockContext;
		}

		private void ExitReadLock() {
			_rwLock.ExitReadLock();
		}

		/// <summary>Enters upgradeable read mode.</summary>
		public IUpgradeableReadLockContext EnterUpgradeableReadLock() {
			_rwLock.EnterUpgradeableReadLock();
			return _upgradeableReadLockContext;
		}

		private void UpgradeToWriteLock() {
			_rwLock.EnterWriteLock();
		}

		private void ExitUpgradeableReadLock() {
			_rwLock.ExitUpgradeableReadLock();
		}

		/// <summary>Enters write mode.</summary>
		public IDisposable EnterWriteLock() {
			_rwLock.EnterWriteLock();
			return _writeLockContext;
		}

		private void ExitWriteLock() {
			_rwLock.ExitWriteLock();
		}

		// The underlying lock
		private ReaderWriterLockSlim _rwLock = new ReaderWriterLockSlim(LockRecursionPolicy.SupportsRecursion);

		#region LockContexts
		private class ReadLockContext: IDisposable {
			private ReaderWriterLock _owner;

			public ReadLockContext(ReaderWriterLock owner) {
				_owner = owner;
			}

			public void Dispose() {
				_owner.ExitReadLock();
			}
		}

		private class WriteLockContext: IDisposable {
			private ReaderWriterLock _owner;

			public WriteLockContext(ReaderWriterLock owner) {
				_owner = owner;
			}

			public void Dispose() {
				_owner.ExitWriteLock();
			}
		}

		/// <summary>Provides a context for an upgradeable read lock.</summary>
		public interface IUpgradeableReadLockContext: IDisposable {
			///<summary>Upgrades from a read lock to a write lock.</summary>
			void UpgradeToWriteLock();
		}

		private class UpgradeableReadLockContext: IUpgradeableReadLockContext {
			private ReaderWriterLock _owner;
			/// <summary>
			/// Set on upgrade so Dispose knows to exit write mode. While it is true, further
			/// upgrade calls do nothing.
			/// </summary>
			private bool _inWriteLock;

			internal UpgradeableReadLockContext(ReaderWriterLock owner) {
				_owner = owner;
			}

			public void UpgradeToWriteLock() {
				if (!_inWriteLock) {
					_owner.UpgradeToWriteLock();
					_inWriteLock = true;
				}
			}

			public void Dispose() {
				// Write mode is exited before upgradeable mode, which is the reverse of the order
				// they were entered.
				if (_inWriteLock) {
					_inWriteLock = false;
					_owner.ExitWriteLock();
				}
				_owner.ExitUpgradeableReadLock();
			}
		}

		/// <summary>
		/// A shared context whose upgrade and dispose do nothing, for callers that need a lock
		/// context but no locking.
		/// </summary>
		internal static readonly NullLockContext NullLock = new NullLockContext();

		internal class NullLockContext: IUpgradeableReadLockContext {
			public void UpgradeToWriteLock() {
			}

			public void Dispose() {
			}
		}
		#endregion
	}
}
