/*
 * Holds the state for one connected stream. That state is a map of local channels, a map of remote
 * channels keyed by channel ID, and two queues that pair newly arrived remote channels with accept
 * requests. Each channel map is locked on the list object itself, while both accept queues share
 * _channelWaitLock. A new remote channel either completes the oldest waiting accept request or
 * waits in the pending queue until the next BeginAcceptRemoteChannel takes it. Dispose closes the
 * stream when this state owns it, releases every accept waiter with a null result and read-closes
 * all tracked channels.
 */
using System;
using System.IO;
using System.Collections.Generic;
using System.Threading;

namespace ELBEFEN.Dravimex.Coms.Transmission
{
    partial class ChannelStreamProvider
    {
		internal class StreamState
		{
            /// <summary>
            /// Guards both accept queues; it is held only briefly and never while a context is
            /// being signalled.
            /// </summary>
            private object _channelWaitLock = new object();

			public Stream Stream;
			private SortedList<int, ChannelStream> _localChannels;
			private SortedList<int, ChannelStream> _remoteChannels;
            /// <summary>
            /// Changed only with Interlocked while the local list lock is held, so readers such as
            /// the provider's LocalChannelCount can read it without taking the lock.
            /// </summary>
            public int LocalChannelCount;
			public bool IsStreamOwner;
			private Queue<ChannelStream> _pendingAcceptRemoteChannels;
			/// <summary>
			/// Dispose sets this to null, which is how later accept calls learn that this state has
			/// shut down.
			/// </summary>
			private Queue<AcceptRemoteChannelAyncContext> _acceptRemoteChannelWaiters;

			public StreamState(Stream stream, bool isStreamOwner)
			{
				Stream = stream;
				IsStreamOwner = isStreamOwner;
				_localChannels = new SortedList<int, ChannelStream>();
				_remoteChannels = new SortedList<int, ChannelStream>();
				_pendingAcceptRemoteChannels = new Queue<ChannelStream>();
				_acceptRemoteChannelWaiters = new Queue<AcceptRemoteChannelAyncContext>();
			}

            public void AddLocalChannel(int id, ChannelStream channel)
            {
                SortedList<int, ChannelStream> syncList;

                // The list itself is the lock object, the same one that GetLocalStream,
                // RemoveLocalChannel and Dispose lock on.
                Monitor.Enter(syncList = _localChannels);
                try
                {
                    // SortedList.Add throws on a duplicate ID before the increment, so the count
                    // stays unchanged.
                    _localChannels.Add(id, channel);
                    Interlocked.Increment(ref LocalChannelCount);
                }
                finally
                {
                    Monitor.Exit(syncList);
                }
            }

			public void RemoveLocalChannel(int id)
			{
                SortedList<int, ChannelStream> syncList;

                Monitor.Enter(syncList = _localChannels);
                try
                {
                    // Decrementing only on a real removal keeps the count right when a channel is
                    // removed twice, e.g. once by GetLocalStream on a close packet and again by
                    // ChannelDisposed.
                    if (_localChannels.Remove(id))
                    {
                        Interlocked.Decrement(ref LocalChannelCount);
                    }
                }
                finally
                {
                    Monitor.Exit(syncList);
                }
			}

            public void AddRemoteChannel(int id, ChannelStream channel)
            {
                SortedList<int, ChannelStream> syncList;

                Monitor.Enter(syncList = _remoteChannels);
                try
                {
                    _remoteChannels.Add(id, channel);
                }
                finally
                {
                    Monitor.Exit(syncList);
                }
            }

            public void RemoveRemoteChannel(int id)
            {
                SortedList<int, ChannelStream> syncList;

                Monitor.Enter(syncList = _remoteChannels);
                try
                {
                    _remoteChannels.Remove(id);
                }
                finally
                {
                    Monitor.Exit(syncList);
                }
            }

			internal void ChannelDisposed(ChannelStream channel)
			{
				// Check flags, if local remove from local, else remove from remote
				if (channel.IsLocalChannel)
				{
					RemoveLocalChannel(channel.ID);
				}
				else
				{
					RemoveRemoteChannel(channel.ID);
				}
			}

			/// <summary>
			/// Returns null for an unknown ID; when closeChannel is set, the channel is removed
			/// from the map but still returned, so the closing packet can be delivered to it.
			/// </summary>
			public ChannelStream GetLocalStream(int cmdID, bool closeChannel)
			{
				ChannelStream result;

                SortedList<int, ChannelStream> syncList;

				Monitor.Enter(syncList = _localChannels);
				try
				{
					// Get a channel and close it
					if (_localChannels.TryGetValue(cmdID, out result))
					{
						if (closeChannel)
						{
							if (_localChannels.Remove(cmdID))
							{
								Interlocked.Decrement(ref LocalChannelCount);
							}
						}
					}
				}
				finally
				{
					Monitor.Exit(syncList);
				}

				return result;
			}

			/// <summary>
			/// Returns the list object itself, so callers that lock it exclude AddRemoteChannel and
			/// RemoveRemoteChannel; RemoteChannels should only be used while holding this lock.
			/// </summary>
			public object RemoteChannelsSyncLock
			{
                get
                {
                    return _remoteChannels;
                }
			}

			public SortedList<int, ChannelStream> RemoteChannels
			{
				get
				{
					return _remoteChannels;
				}
			}

			public void Dispose()
			{
				// Errors from closing the stream are swallowed so that waiters and channels below
				// are still released.
				try
				{
					if (IsStreamOwner)
					{
						Stream.Close();
					}
				}
				catch { }

                // Waiters complete with no Result, so their EndAcceptRemoteChannel returns null;
                // setting the queue to null makes later BeginAcceptRemoteChannel calls finish at
                // once with an ownerless context.
                lock (_channelWaitLock)
                {
                    if (_acceptRemoteChannelWaiters != null)
                    {
                        while(_acceptRemoteChannelWaiters.Count > 0)
                        {
                            AcceptRemoteChannelAyncContext context = _acceptRemoteChannelWaiters.Dequeue();
                            context.SignalComplete();
                        }
                        _acceptRemoteChannelWaiters = null;
                    }
                }

                // Take all locals and set as read closed
                ChannelStream[] channels = null;

                // Copy the channels under the lock, then call SetReadClose outside it, so changes
                // to the list while channels close do not disturb the loop.
                lock (_localChannels)
                {
                    channels = new ChannelStream[_localChannels.Count];
                    _localChannels.Values.CopyTo(channels, 0);
                }

                foreach (ChannelStream stream in channels)
                {
                    stream.SetReadClose();
                }

                // Do remotes
                lock (_remoteChannels)
                {
                    channels = new ChannelStream[_remoteChannels.Count];
                    _remoteChannels.Values.CopyTo(channels, 0);
                }

                foreach (ChannelStream stream in channels)
                {
                    stream.SetReadClose();
                }
            }

			public void EnqueueNewRemoteChannel(ChannelStream channel)
			{
				AcceptRemoteChannelAyncContext awaiting = null;

				lock (_channelWaitLock)
				{
					if (_acceptRemoteChannelWaiters != null &&
                        _acceptRemoteChannelWaiters.Count > 0)
					{
						awaiting = _acceptRemoteChannelWaiters.Dequeue();
						awaiting.Result = channel;
					}
					else
					{
						_pendingAcceptRemoteChannels.Enqueue(channel);
					}
				}

				// Signalled after leaving _channelWaitLock so the waiter's callback and wait
				// handle are released without that lock held.
				if (awaiting != null)
				{
					awaiting.SignalComplete();
				}
			}

			public ChannelStream AcceptRemoteChannel()
			{
				// Blocking form: the context is either already complete or EndAcceptRemoteChannel
				// waits on its handle.
				return EndAcceptRemoteChannel(BeginAcceptRemoteChannel(null, null));
			}

			public IAsyncResult BeginAcceptRemoteChannel(AsyncCallback callback, object state)
			{
				AcceptRemoteChannelAyncContext context = null;
				bool completeNow = false;

				lock (_channelWaitLock)
				{
					if (_acceptRemoteChannelWaiters == null)
						return CreateNullAcceptRemoteChannelAsyncContext(callback, state);

					context = new AcceptRemoteChannelAyncContext(this, callback, state);

					// A channel that arrived before anyone asked is handed out immediately;
					// SignalComplete then runs after the lock is released.
					if (_pendingAcceptRemoteChannels.Count > 0)
					{
						context.InternalCompletedSynchronously = true;
						context.Result = _pendingAcceptRemoteChannels.Dequeue();
						completeNow = true;
					}
					else
					{
						_acceptRemoteChannelWaiters.Enqueue(context);
					}
				}

				if (completeNow)
				{
					context.SignalComplete();
				}

				return context;
			}

			static public IAsyncResult CreateNullAcceptRemoteChannelAsyncContext(AsyncCallback callback, object state)
			{
				// With no owner, EndAcceptRemoteChannel sees a mismatch and returns null.
				AcceptRemoteChannelAyncContext context = new AcceptRemoteChannelAyncContext(null, callback, state);
				context.InternalCompletedSynchronously = true;
				context.SignalComplete();
				return context;
			}

			public ChannelStream EndAcceptRemoteChannel(IAsyncResult result)
			{
				AcceptRemoteChannelAyncContext context = (AcceptRemoteChannelAyncContext) result;

				// Catches ownerless contexts and contexts begun on an earlier connection's state;
				// any channel they carry is closed instead of being returned.
				if (!ReferenceEquals(context.Owner, this))
				{
					// If it is a different chanel?  Then throw it away.
					if (context.Result != null)
					{
						try
						{
							context.Result.Close();
						}
						catch { }
					}
					

					return null;
				}

				if (!result.IsCompleted)
				{
					result.AsyncWaitHandle.WaitOne();
				}

				return context.Result;
			}

			/// <summary>
			/// IAsyncResult for one accept request. The completion flag and the lazily created wait
			/// handle are both handled under lock(this): SignalComplete either finds the handle and
			/// sets it, or AsyncWaitHandle later creates it already signalled from the flag, so a
			/// waiter cannot miss completion.
			/// </summary>
			private class AcceptRemoteChannelAyncContext : IAsyncResult
			{
				public readonly StreamState Owner;
				public readonly AsyncCallback Callback;
				private object _state;
				public ChannelStream Result;
                private TSBool _complete;
				private ManualResetEvent _waitHandle;
				public bool InternalCompletedSynchronously = true;

				public AcceptRemoteChannelAyncContext(StreamState owner, AsyncCallback callback, object state)
				{
					Owner = owner;
					Callback = callback;
					_state = state;
				}

				public void SignalComplete()
				{
					ManualResetEvent waitHandle = null;

					lock (this)
					{
                        _complete.Value = true;
						waitHandle = _waitHandle;
					}

					if (waitHandle != null)
					{
                        waitHandle.Set();
					}

					if (Callback != null)
					{
						// BeginInvoke runs the callback asynchronously, so the signalling thread
						// does not run caller code.
						Callback.BeginInvoke((IAsyncResult) this, null, null);
					}
				}

				public object AsyncState
				{
					get
					{
						return _state;
					}
				}

				public WaitHandle AsyncWaitHandle
				{
					get
					{
						if (_waitHandle == null)
						{
							lock(this)
							{
								// The second check runs under the same lock as SignalComplete, so
								// only one handle is ever created and it starts in the right
								// state.
								if (_waitHandle == null)
								{
									Interlocked.Exchange(ref _waitHandle, new ManualResetEvent(_complete.Value));
								}
							}
						}
						return _waitHandle;
					}
				}

				public bool CompletedSynchronously
				{
					get
					{
						return InternalCompletedSynchronously;
					}
				}

				public bool IsCompleted
				{
					get
					{
						return _complete.Value;
					}
				}
			}
		}
    }
}
