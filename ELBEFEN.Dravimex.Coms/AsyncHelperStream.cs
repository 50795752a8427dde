using System;
using System.IO;
using System.Threading;

namespace ELBEFEN.Dravimex.Coms
{
    /// <summary>
    /// Base of the library's streams whose reads complete asynchronously. A subclass implements
    /// OnBeginRead and completes the given ReadContext exactly once, on the calling thread or on
    /// another one; this class builds Read, BeginRead and EndRead on that. OnDispose runs once on
    /// the first Dispose or Close.
    /// </summary>
    public abstract class AsyncHelperStream : Stream
    {
        /// <summary>
        /// Callbacks of reads that complete inline are nested at most this deep on one thread;
        /// deeper ones go to the thread pool, so a reader that begins its next read from the
        /// callback does not grow the stack without bound.
        /// </summary>
        private const int MaxInlineCallbackDepth = 16;

        [ThreadStatic]
        private static int _inlineCallbackDepth;

        private int _disposed;

        protected bool Disposed
        {
            get { return _disposed != 0; }
        }

        protected abstract void OnBeginRead(ReadContext readContext);

        protected virtual void OnDispose()
        {
        }

        protected override void Dispose(bool disposing)
        {
            try
            {
                if (Interlocked.Exchange(ref _disposed, 1) == 0)
                    OnDispose();
            }
            finally
            {
                base.Dispose(disposing);
            }
        }

        public override int Read(byte[] buffer, int offset, int count)
        {
            return EndRead(BeginRead(buffer, offset, count, null, null));
        }

        public override IAsyncResult BeginRead(byte[] buffer, int offset, int count, AsyncCallback callback, object state)
        {
            ReadContext readContext = new ReadContext(buffer, offset, count, callback, state);
            try
            {
                OnBeginRead(readContext);
            }
            catch (Exception ex)
            {
                readContext.SetResult(ex);
            }
            return readContext;
        }

        public override int EndRead(IAsyncResult asyncResult)
        {
            ReadContext readContext = asyncResult as ReadContext;
            if (readContext == null)
                throw new ArgumentException("The IAsyncResult does not come from BeginRead.", "asyncResult");
            return readContext.WaitForResult();
        }

        /// <summary>
        /// One pending read: where to put the data, and its result once set.
        /// </summary>
        public class ReadContext : IAsyncResult
        {
            public readonly byte[] Buffer;
            public readonly int Offset;
            public readonly int Count;

            private readonly AsyncCallback _callback;
            private readonly object _asyncState;
            private readonly object _lock = new object();
            private ManualResetEvent _waitHandle;
            private int _resultSet;
            private bool _completed;
            private int _result;
            private Exception _exception;

            internal ReadContext(byte[] buffer, int offset, int count, AsyncCallback callback, object asyncState)
            {
                Buffer = buffer;
                Offset = offset;
                Count = count;
                _callback = callback;
                _asyncState = asyncState;
            }

            public void SetResult(int bytesRead)
            {
                Complete(bytesRead, null);
            }

            public void SetResult(Exception exception)
            {
                Complete(0, exception);
            }

            /// <summary>
            /// Only the first result counts; later ones are ignored.
            /// </summary>
            private void Complete(int bytesRead, Exception exception)
            {
                if (Interlocked.Exchange(ref _resultSet, 1) != 0)
                    return;

                lock (_lock)
                {
                    _result = bytesRead;
                    _exception = exception;
                    _completed = true;
                    if (_waitHandle != null)
                        _waitHandle.Set();
                    Monitor.PulseAll(_lock);
                }

                if (_callback == null)
                    return;
                if (_inlineCallbackDepth >= MaxInlineCallbackDepth)
                {
                    ThreadPool.UnsafeQueueUserWorkItem(new WaitCallback(RunCallback), null);
                    return;
                }
                _inlineCallbackDepth++;
                try
                {
                    RunCallback(null);
                }
                finally
                {
                    _inlineCallbackDepth--;
                }
            }

            private void RunCallback(object unused)
            {
                try
                {
                    _callback(this);
                }
                catch
                {
                    // The completing side (socket, timer or pool thread) has nobody to report to.
                }
            }

            internal int WaitForResult()
            {
                lock (_lock)
                {
                    while (!_completed)
                        Monitor.Wait(_lock);
                }
                if (_exception != null)
                    throw _exception;
                return _result;
            }

            public object AsyncState
            {
                get { return _asyncState; }
            }

            public WaitHandle AsyncWaitHandle
            {
                get
                {
                    lock (_lock)
                    {
                        if (_waitHandle == null)
                            _waitHandle = new ManualResetEvent(_completed);
                        return _waitHandle;
                    }
                }
            }

            public bool CompletedSynchronously
            {
                get { return false; }
            }

            public bool IsCompleted
            {
                get { return _completed; }
            }
        }
    }
}
