/*
 * Keeps a combined handler delegate that threads can add to, remove from and raise; changes happen
 * under a lock, while raising invokes a snapshot taken under that lock, so handlers run outside
 * it.
 */
using System;

namespace ELBEFEN.Dravimex.Coms.Transmission
{
    internal class ThreadedDelegateHandler
    {
        private Delegate _delegate;
        private object _lock;
        public ThreadedDelegateHandler() : this(null) { }
        /// <summary>
        /// Without a supplied lock object the instance locks on itself.
        /// </summary>
        public ThreadedDelegateHandler(object @lock)
        {
            if (@lock == null)
                _lock = this;
            else
                _lock = @lock;
        }

        public void AddHandler(Delegate handler)
        {
            lock (_lock)
            {
                _delegate = Delegate.Combine(_delegate, handler);
            }
        }
        public void RemoveHandler(Delegate handler)
        {
            lock (_lock)
            {
                _delegate = Delegate.Remove(_delegate, handler);
            }
        }
        /// <summary>
        /// Handlers run in order with the same arguments; when ignoreErrors is false, the first
        /// exception stops the remaining handlers.
        /// </summary>
        public void RaiseEvent(bool ignoreErrors, params object[] args)
        {
            foreach (Delegate del in GetInvocationList())
                try
                {
                    del.DynamicInvoke(args);
                }
                catch
                {
                    if (!ignoreErrors) throw;
                }
        }

        public Delegate[] GetInvocationList()
        {
            Delegate[] handlerList = null;
            lock (_lock)
                if (_delegate != null) handlerList = _delegate.GetInvocationList();
            // An empty shared array replaces null, so callers can loop without checking.
            return handlerList == null ? EMPTY_DELEGATE_LIST : handlerList;
        }

        private static readonly Delegate[] EMPTY_DELEGATE_LIST = new Delegate[0];
    }
}
