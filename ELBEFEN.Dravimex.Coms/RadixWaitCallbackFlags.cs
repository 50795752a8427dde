using System;

namespace ELBEFEN.Dravimex.Coms
{
    /// <summary>
    /// How Utils.StartThread runs a callback.
    /// </summary>
    [Flags]
    internal enum RadixWaitCallbackFlags
    {
        None = 0,
        /// <summary>
        /// Run on a dedicated thread rather than the thread pool.
        /// </summary>
        NoWorkerPool = 1
    }
}
