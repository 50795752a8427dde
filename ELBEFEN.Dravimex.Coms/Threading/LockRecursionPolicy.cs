namespace ELBEFEN.Dravimex.Coms.Threading
{
	#region Enumerations

	// Defines lock recursion mode.
	public enum LockRecursionPolicy
	{
		// If a thread tries to enter a lock recursively, an exception is thrown.
        NoRecursion = 0,
		// A thread can enter a lock recursively.
        SupportsRecursion = 1
	};

	#endregion
}
