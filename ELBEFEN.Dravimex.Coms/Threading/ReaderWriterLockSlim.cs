namespace ELBEFEN.Dravimex.Coms.Threading
{
	/// <summary>
	/// The reader/writer lock RealTimeSync takes, with 002's own LockRecursionPolicy; the work is
	/// done by the framework's lock.
	/// </summary>
	internal class ReaderWriterLockSlim
	{
		private readonly System.Threading.ReaderWriterLockSlim _lock;

		public ReaderWriterLockSlim(LockRecursionPolicy recursionPolicy)
		{
			_lock = new System.Threading.ReaderWriterLockSlim(recursionPolicy == LockRecursionPolicy.SupportsRecursion
				? System.Threading.LockRecursionPolicy.SupportsRecursion : System.Threading.LockRecursionPolicy.NoRecursion);
		}

		public void EnterReadLock() { _lock.EnterReadLock(); }
		public void ExitReadLock() { _lock.ExitReadLock(); }
		public void EnterUpgradeableReadLock() { _lock.EnterUpgradeableReadLock(); }
		public void ExitUpgradeableReadLock() { _lock.ExitUpgradeableReadLock(); }
		public void EnterWriteLock() { _lock.EnterWriteLock(); }
		public void ExitWriteLock() { _lock.ExitWriteLock(); }
	}
}
