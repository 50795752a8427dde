/*
 * Pools SocketAsyncEventArgs objects so that each one reads and writes into its own fixed slice of
 * a large shared byte array, and hands them out and takes them back without a lock on the common
 * path. The pool keeps a list of blocks, and GetFreeItem scans each block for an item whose status
 * it can flip from free to taken. Only when every block is full does it take a lock, build a new
 * list with one more block and publish it. An item stays taken until ReturnToPool is called with
 * the context it got at checkout. While taken, completions go to the attached ICompletedListener.
 */
using System;
using System.Net.Sockets;
using System.Collections.Generic;
using System.Threading;

namespace ELBEFEN.Dravimex.Coms.Net
{
    public class EnhancedSocketEventArgPool
    {
        /// <summary>
        /// With the defaults, one block allocates 100 × 10240 = 1,024,000 bytes in a single array.
        /// </summary>
        public const int DefaultBufferSize = 10 * 1024;
        public const int DefaultItemCount = 100;

        private int _itemBufferSize;
        /// <summary>
        /// Number of items in each block added after the first, when all existing blocks are full.
        /// </summary>
        private int _increaseItemCount;
        /// <summary>
        /// Never changed in place: growth builds a new list and swaps the reference, so a thread
        /// still iterating the old list is never disturbed.
        /// </summary>
        private List<SocketEventArgBlock> _blocks;

        public EnhancedSocketEventArgPool()
            : this(DefaultBufferSize, DefaultItemCount)
        {
        }

        public EnhancedSocketEventArgPool(int itemBufferSize, int initialItemCount)
            : this(itemBufferSize, initialItemCount, initialItemCount)
        {
        }

        /// <summary>
        /// Serialises only the growth path; handing out and returning items never take this lock.
        /// </summary>
        private Object _increaseBlockLock = new Object();

        public EnhancedSocketEventArgPool(int itemBufferSize, int initialItemCount, int increaseItemCount)
        {
            _itemBufferSize = itemBufferSize;
            _increaseItemCount = increaseItemCount;

            // The first block is sized by initialItemCount, which may differ from the size of
            // later blocks.
            _blocks = new List<SocketEventArgBlock>(new [] { new SocketEventArgBlock(_itemBufferSize, initialItemCount) });
        }

        /// <summary>
        /// Loops until it gets an item, growing the pool as often as needed, so it never returns
        /// null.
        /// </summary>
        public EnhancedSocketAsyncEventArgs GetFreeItem()
        {
            int blockCount = 0;

            while (true)
            {
                // A local copy of the reference keeps the count and the enumeration on the same
                // list, even if another thread swaps in a larger one meanwhile.
                List<SocketEventArgBlock> blocks = _blocks;

                blockCount = blocks.Count;

                foreach (SocketEventArgBlock block in blocks)
                {
                    EnhancedSocketAsyncEventArgs item = block.GetFreeItem();
                    if (item != null)
                    {
                        return item;
                    }
                }

                // If the list has grown since the snapshot, the loop simply rescans the larger
                // list instead of adding another block.
                if (_blocks.Count <= blockCount)
                {
                    SocketEventArgBlock newBlock = null;

                    lock (_increaseBlockLock)
                    {
                        // Checked again under the lock because another thread may have grown the
                        // list while this one waited; continue restarts the outer while loop with
                        // the new list.
                        if (_blocks.Count > blockCount)
                        {
                            // another thread has already added a new block while we were waiting for the lock
                            // continue with the current blocks
                            newBlock = _blocks[blockCount];
                            continue;
                        }
                        else
                        {
                            // nobody has added a new block (and we are in the lock, so nobody can do it now)
                            // replace block collection with a new one that contains a new block
                            newBlock = new SocketEventArgBlock(_itemBufferSize, _increaseItemCount);
                            // Copies all current blocks and appends the new one, so readers see
                            // either the old list or the complete new one.
                            List<SocketEventArgBlock> newList = new List<SocketEventArgBlock>(_blocks.Count + 1);
                            newList.AddRange(_blocks);
                            newList.Add(newBlock);
                            
                            Interlocked.Exchange(ref _blocks, newList);
                        }
                    }

                    // The new block is tried first, since its items are all still free; if another
                    // thread drains it first, the outer loop scans again.
                    if (newBlock != null)
                    {
                        EnhancedSocketAsyncEventArgs item = newBlock.GetFreeItem();
                        if (item != null)
                        {
                            return item;
                        }
                    }
                }
            }
        }

        internal class SocketEventArgBlock
        {
            private byte[] _buffer;
            private EnhancedSocketAsyncEventArgs[] _args;
            private int _itemCount;
            private int _itemBufferSize;

            public SocketEventArgBlock(int itemBufferSize, int itemCount)
            {
                _itemCount = itemCount;
                _itemBufferSize = itemBufferSize;
                // Item i owns bytes from i × itemBufferSize onward; with 10240-byte items, item 3
                // starts at 30720.
                _buffer = new byte[_itemCount * _itemBufferSize];
                _args = new EnhancedSocketAsyncEventArgs[_itemCount];

                int offset = 0;

                for (int i = 0; i < _itemCount; i++)
                {
                    EnhancedSocketAsyncEventArgs args = new EnhancedSocketAsyncEventArgs(this, i);
                    args.SetBuffer(_buffer, offset, _itemBufferSize);
                    _args[i] = args;
                    offset += _itemBufferSize;
                }
            }

            public EnhancedSocketAsyncEventArgs GetFreeItem()
            {
                // Scans every item twice before giving up, so an item freed after the first pass
                // went past it can still be found.
                for (int turn = 1; turn <= 2; turn++)
                {
                    for (int i = 0; i < _itemCount; i++)
                    {
                        if (_args[i].GetFree())
                        {
                            return _args[i];
                        }
                    }
                }

                return null;
            }
        }
    }

    /// <summary>
    /// Pool items are created only through the internal constructor; the public constructor makes a
    /// standalone item with its own DefaultBufferSize buffer and no block.
    /// </summary>
    public class EnhancedSocketAsyncEventArgs : SocketAsyncEventArgs
    {
        internal readonly EnhancedSocketEventArgPool.SocketEventArgBlock PoolBlock;
        internal readonly int PoolIndex;

        /// <summary>
        /// 0 means free and 1 means taken; GetFree claims the item only by the compare-exchange
        /// from 0 to 1.
        /// </summary>
        private int _poolStatus;
        /// <summary>
        /// Set to 1 at checkout and cleared by the first successful ReturnToPool, so a second
        /// return of the same checkout does nothing.
        /// </summary>
        private int _pendingPoolStatus;
        /// <summary>
        /// A fresh object per checkout; holders of an earlier checkout's context can no longer
        /// return the item once it has been handed out again.
        /// </summary>
        private object _poolContext;
        private Socket _currentSocket;
        private ICompletedListener _listener;

        public EnhancedSocketAsyncEventArgs()
        {
            this.SetBuffer(new byte[EnhancedSocketEventArgPool.DefaultBufferSize], 0, EnhancedSocketEventArgPool.DefaultBufferSize);
        }

        internal EnhancedSocketAsyncEventArgs(EnhancedSocketEventArgPool.SocketEventArgBlock poolBlock, int poolIndex)
        {
            this.PoolBlock = poolBlock;
            this.PoolIndex = poolIndex;
            this.DisconnectReuseSocket = true;
        }

        internal bool GetFree()
        {
            if (Interlocked.CompareExchange(ref _poolStatus, 1, 0) == 0)
            {
                // The context and pending flag are set after the status is claimed, so no other
                // thread can reach this item between these steps through GetFree.
                Interlocked.Exchange(ref _poolContext, new object());
                Interlocked.Exchange(ref _pendingPoolStatus, 1);
                return true;
            }

            return false;
        }

        public bool ReturnToPool()
        {
            return ReturnToPool(_poolContext);
        }

        /// <summary>
        /// Returns false when the context does not match the current checkout or the item has
        /// already been returned.
        /// </summary>
        public bool ReturnToPool(object poolContextCheck)
        {
            if (poolContextCheck == _poolContext)
            {
                if (Interlocked.CompareExchange(ref _pendingPoolStatus, 0, 1) == 1)
                {
                    if (this.CurrentSocket != null && this.CurrentSocket.Connected)
                    {
                        try
                        {
                            // The socket is shut down and dropped rather than kept for reuse with
                            // Disconnect(true), which on Mono leaves the connection open while a
                            // receive is pending, so the peer never saw the close. A socket that
                            // is not connected stays in CurrentSocket.
                            this.CurrentSocket.Shutdown(SocketShutdown.Both);
                        }
                        catch
                        {
                        }

                        KillSocket();
                    }
                    // Listener is cleared before the status is reset, so a new holder never
                    // inherits the previous listener.
                    _listener = null;
                    Interlocked.Exchange(ref _poolContext, null);
                    // Resetting the status last makes the item visible to GetFree only after all
                    // cleanup above is done.
                    Interlocked.Exchange(ref _poolStatus, 0);
                    return true;
                }
            }

            return false;
        }

        internal void KillSocket()
        {
            if (_currentSocket != null)
            {
                try
                {
                    try
                    {
                        _currentSocket.Close();
                    }
                    catch
                    {
                    }
                }
                finally
                {
                    // Cleared in finally so that the socket reference is dropped even if Close
                    // throws.
                    _currentSocket = null;
                }
            }
        }

        public object PoolContext
        {
            get
            {
                return _poolContext;
            }
        }

        internal ICompletedListener Listener
        {
            get { return _listener; }
            set { _listener = value; }
        }

        protected override void OnCompleted(SocketAsyncEventArgs e)
        {
            // Read once into a local so that ReturnToPool clearing the field mid-call cannot make
            // the null check and the call see different values.
            ICompletedListener listener = _listener;
            try
            {
                if (listener != null)
                {
                    listener.AsyncCompleted(this);
                }
                else
                {
                    base.OnCompleted(e);
                }
            }
            catch
            {
                // ignore all errors
                try
                {
                    // On a failure in the handler, the listener closes the connection if one is
                    // attached; otherwise only the socket is closed.
                    if (listener != null)
                    {
                        listener.Close(this);
                    }
                    else
                    {
                        KillSocket();
                    }
                }
                catch
                {
                    // ignore all errors
                }
            }
        }

        internal Socket CurrentSocket
        {
            get { return _currentSocket; }
            set { _currentSocket = value; }
        }

        /// <summary>
        /// AsyncCompleted receives each finished operation, and Close is called when that handling
        /// throws.
        /// </summary>
        internal interface ICompletedListener
        {
            void AsyncCompleted(EnhancedSocketAsyncEventArgs e);
            void Close(EnhancedSocketAsyncEventArgs e);
        }
    }
}
