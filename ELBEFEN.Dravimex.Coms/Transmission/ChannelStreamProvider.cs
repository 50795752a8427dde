/*
 * Multiplexes many logical channels over one read/write stream. Connect installs a StreamState and
 * starts an asynchronous read loop that parses 9-byte headers and their payloads.
 * ProcessReadPacket then routes each payload to a local channel, an existing remote channel or a
 * newly created remote one, which is offered to accept callers. Channels send through
 * SendPacketData, which serialises writes on _streamLock. A read or write failure queues a
 * Disconnect for the stream involved; Disconnect swaps out the state, disposes it and raises
 * Disconnected once. Ping sends length-prefixed text on a ping channel, which the far side's
 * ProcessPingChannel echoes back.
 */
using System;
using System.IO;
using System.Threading;

namespace ELBEFEN.Dravimex.Coms.Transmission
{
	public partial class ChannelStreamProvider : IDisposable
	{
		private static readonly TimeSpan DefaultDisconnectLockWaitTime = TimeSpan.FromMinutes(5);
		private static readonly TimeSpan DefaultConnectLockWaitTime = TimeSpan.FromMinutes(5);
		private static readonly TimeSpan DefaultSendPacketDataLockWaitTime = TimeSpan.FromMinutes(30);

        public enum ImplementationVersions
        {
            Version1 = 1,
            Version2 = 2
        }

		public delegate void DisconnectedHandler(ChannelStreamProvider sender, EventArgs e);

        private object _streamLock = new object();
        private ThreadedDelegateHandler _disconnectedHandler;
        /// <summary>
        /// Incremented before use, so the first local channel ID is 2.
        /// </summary>
        private int _nextChannelId = 1;
        private int _implVersion;
        /// <summary>
        /// Null while disconnected and swapped with Interlocked; readers copy it into a local and
        /// work with that snapshot.
        /// </summary>
        private StreamState _streamState;
        private bool _defaultIsStreamOwner = true;
        private TSDateTime _connectTimestamp;
        private TSDateTime _lastSendTimestamp;
        private TSDateTime _lastReceiveTimestamp;
        private object _tag;
        private bool _disposedValue;

        public event DisconnectedHandler Disconnected
        {
            add
            {
                _disconnectedHandler.AddHandler(value);
            }
            remove
            {
                _disconnectedHandler.RemoveHandler(value);
            }
        }

		public ChannelStreamProvider(ImplementationVersions implementationVersion)
		{
			_implVersion = (int) implementationVersion;
			_disconnectedHandler = new ThreadedDelegateHandler(this);
		}

		/// <summary>
		/// The finalizer passes false, so Disconnect is never called from the finalizer thread.
		/// </summary>
		~ChannelStreamProvider()
		{
			// Do not re-create Dispose clean-up code here.
			// Calling Dispose(false) is optimal for readability and maintainability.
			Dispose(false);
		}

		protected virtual void Dispose(bool disposing)
		{
            try
            {
                if (!_disposedValue)
                {
                    if (disposing)
                    {
                        Disconnect();
                    }
                }
            }
            finally
            {
                // Set in finally, so a Disconnect that throws still marks the object disposed and
                // is not tried again.
                _disposedValue = true;
            }
		}

		#region " IDisposable Support "


		void IDisposable.Dispose()
		{
			// Do not change this code.  Put cleanup code in Dispose(bool disposing) above.
			Dispose(true);
			GC.SuppressFinalize(this);
		}


		#endregion

		public void Connect(Stream stream)
		{
			Connect(stream, IsStreamOwner);
		}

        public void Connect(Stream stream, bool isStreamOwner)
        {
            // If the lock cannot be had within five minutes, the finally skips Exit and
            // LockTimeoutException reaches the caller.
            bool lockTaken = Monitor.TryEnter(_streamLock, DefaultConnectLockWaitTime);
            try
            {
                if (!lockTaken)
                    throw new LockTimeoutException();

                if (!stream.CanRead || !stream.CanWrite)
                {
                    throw new ApplicationException("This stream has been closed, or does not support reading or writing.");
                }

                // Installs the state only when none exists; a second Connect without Disconnect
                // throws, and the new StreamState is discarded.
                if (Interlocked.CompareExchange(ref _streamState, new StreamState(stream, isStreamOwner), null) != null)
                {
                    throw new ApplicationException("A stream is already being handled.");
                }

                // Capture the connect timestam
                _connectTimestamp.SetUtcNow();
                // All three timestamps start equal, so both idle times are measured from the
                // moment of connecting.
                _lastSendTimestamp.Value = _connectTimestamp.Value;
                _lastReceiveTimestamp.Value = _connectTimestamp.Value;

                // Lets go!
                BeginReading();
            }
            finally
            {
                if (lockTaken)
                    Monitor.Exit(_streamLock);
            }
		}

		public bool IsStreamOwner
		{
			get
			{
				StreamState state = _streamState;
				if (state != null)
				{
					return state.IsStreamOwner;
				}
				else
				{
					return _defaultIsStreamOwner;
				}
			}
			// Changes both the default used by later Connect(stream) calls and the current
			// connection's ownership, which StreamState.Dispose reads when disconnecting.
			set
			{
				_defaultIsStreamOwner = value;
				StreamState state = _streamState;
				if (state != null)
				{
					state.IsStreamOwner = value;
				}
			}
		}

		public Stream Stream
		{
			get
			{
				StreamState state = _streamState;
				if (state != null)
					return state.Stream;
				else
					return null;
			}
		}

		public void Disconnect()
		{
			Disconnect(null);
		}

        /// <summary>
        /// A null streamToClose means whatever is connected. A given stream is closed only if it is
        /// still the current one, so a late failure from an old read loop cannot close a newer
        /// connection.
        /// </summary>
        private void Disconnect(Stream streamToClose)
        {
            bool closed = false;

            try
            {
                bool lockTaken = false;

                try
                {
                    // Execution continues even if the wait times out; the CompareExchange below
                    // still lets only one caller remove and dispose a given state.
                    lockTaken = Monitor.TryEnter(_streamLock, DefaultDisconnectLockWaitTime);

                    StreamState state = _streamState;
                    if (state != null &&
                        (streamToClose == null || ReferenceEquals(streamToClose, state.Stream)))
                    {
                        if (Interlocked.CompareExchange(ref _streamState, null, state) == state)
                        {
                            closed = true;

                            try
                            {
                                state.Dispose();
                            }
                            catch { }
                        }
                    }
                }
                finally
                {
                    if (lockTaken)
                        Monitor.Exit(_streamLock);
                }
            }
            finally
            {
                // Only the caller that removed the state raises Disconnected, and it does so after
                // _streamLock has been released.
                if (closed)
                {
                    try
                    {
                        if (_disconnectedHandler != null)
                        {
                            _disconnectedHandler.RaiseEvent(true, this, EventArgs.Empty);
                        }
                    }
                    catch { }
                }
            }
		}

		private void BeginDisconnect(Stream stream)
		{
			try
			{
                // Runs Disconnect on a pool thread so read callbacks and senders do not block for
                // up to five minutes on _streamLock; if queueing fails, it falls back to the
                // current thread.
                if (!ThreadPool.UnsafeQueueUserWorkItem(DisconnectCallback, stream))
				{
					// Try just closing this thread
					Disconnect(stream);
				}
			}
			catch
			{
				// Big problem, try closing on this thread
				Disconnect(stream);
			}
		}

		private void DisconnectCallback(object state)
		{
			try
			{
				Disconnect((Stream) state);
			}
			catch
			{
			}
		}

        private void UpdateSendTimestamp()
        {
            _lastSendTimestamp.SetUtcNow();
        }

        private void UpdateReceiveTimestamp()
        {
            _lastReceiveTimestamp.SetUtcNow();
        }

		public DateTime ConnectedTime
		{
			get
			{
				return (DateTime) _connectTimestamp;
			}
		}

		public DateTime LastSendTime
		{
			get
			{
				return (DateTime) _lastSendTimestamp;
			}
		}

		public DateTime LastReceiveTime
		{
            get
            {
                return (DateTime) _lastReceiveTimestamp;
            }
		}

		public bool Connected
		{
			get
			{
				return (_streamState != null);
			}
		}

		public object Tag
		{
			get
			{
				return _tag;
			}
			set
			{
				_tag = value;
			}
		}

		internal int LocalChannelCount
		{
            get
            {
                StreamState state = _streamState;
                if (state != null)
                    return state.LocalChannelCount;
                else
                    return 0;
            }
		}

		public ChannelStream CreateChannel()
		{
			return CreateChannel(-1);
		}

		public ChannelStream CreateChannel(int bufferSize)
		{
			return CreateChannel(ChannelFlags.None, bufferSize);
		}

		private ChannelStream CreateChannel(ChannelFlags initFlags, int bufferSize)
		{
			StreamState state = _streamState;
			if (state == null)
				throw new NotConnectedException();

			// The atomic increment gives concurrent creators distinct IDs without taking
			// _streamLock.
			int id = Interlocked.Increment(ref _nextChannelId);
			// Marked as a local channel, plus any caller flags such as PingChannel; bufferSize is
			// passed through unchanged.
			ChannelStream result = new ChannelStream(this, state, id, ChannelFlags.LocalChannel | initFlags, ChannelFlags.None, bufferSize);
			state.AddLocalChannel(id, result);
			return result;
		}

		private class PingState
		{
			public PingResult PingResult;

            private ManualResetEvent _pingWait;

			public PingState()
			{
                _pingWait = new ManualResetEvent(false);
			}

			public void SetResult(PingResult pingResult)
			{
				PingResult = pingResult;
				_pingWait.Set();
			}

			public bool Wait(TimeSpan timeout)
			{
                // The timeout is converted to milliseconds, so the default of one minute waits
                // 60000 ms.
                return _pingWait.WaitOne((int) timeout.TotalMilliseconds, false);
			}
		}

		public PingResult Ping()
		{
			return Ping(TimeSpan.FromMinutes(1));
		}

		public PingResult Ping(TimeSpan timeout)
		{
			PingState pingState = new PingState();

            // The ping runs on a pool thread so this thread can apply the timeout; after TimeOut
            // is returned, the callback may still finish and set a result that nobody reads.
            if (!ThreadPool.UnsafeQueueUserWorkItem(PingCallback, pingState))
				// Retry Later
				return PingResult.RetryLater;

			if (!pingState.Wait(timeout))
				return PingResult.TimeOut;

			return pingState.PingResult;
		}

		private void PingCallback(object state)
		{
			PingState pingState = (PingState) state;

            try
            {
                using (ChannelStream channel = CreateChannel(ChannelFlags.PingChannel, -1))
                {
                    string txtToSend = "PING:" + DateTime.UtcNow.ToString("yyyyMMddHHmmss");
                    byte[] dataToSend = System.Text.Encoding.UTF8.GetBytes(txtToSend);

                    // WriteBinary Length + Data
                    BinaryWriter writer = new BinaryWriter(channel);
                    // BinaryWriter writes a 4-byte length before the bytes; ProcessPingChannel
                    // reads that length and echoes only the data, so the reply should equal the
                    // text bytes exactly.
                    writer.Write(dataToSend.Length);
                    writer.Write(dataToSend);

                    channel.Flush();

                    // Read back the data
                    dataToSend = channel.ReadAll();

                    // Check it
                    if (txtToSend != System.Text.Encoding.UTF8.GetString(dataToSend))
                    {
                        // Set an error
                        pingState.SetResult(PingResult.TransmissionError);
                    }
                    else
                    {
                        // All went swimmingly!
                        pingState.SetResult(PingResult.Success);
                    }
                }
            }
            catch (IOException)
            {
                // Each failure is reported as a result value instead of an exception, because
                // nothing catches exceptions on this pool thread.
                pingState.SetResult(PingResult.IOException);
            }
            catch (System.TimeoutException)
            {
                pingState.SetResult(PingResult.TimeOut);
            }
            catch
            {
                pingState.SetResult(PingResult.UnknownError);
            }
        }

		internal void SendPacketData(ChannelStream channel, byte[] data, int length, bool ignoreErrors)
		{
            bool doDisconnect = true;

			try
			{
                bool lockTaken = false;

                try
                {
                    // Write and Flush happen under _streamLock, so packets from different channels
                    // never interleave on the stream.
                    lockTaken = Monitor.TryEnter(_streamLock, DefaultSendPacketDataLockWaitTime);

                    // A lock timeout throws inside the outer try, so the catch, with doDisconnect
                    // still true, queues a disconnect of the channel's stream.
                    if (!lockTaken)
                        throw new LockTimeoutException();

                    StreamState currentState = _streamState;
                    // The channel belongs to a closed or replaced connection, so the current one
                    // is left alone; with ignoreErrors set, the data is dropped silently.
                    if (currentState == null || !ReferenceEquals(currentState, channel.StreamState))
                    {
                        doDisconnect = false;
                        
                        if (ignoreErrors)
                            return;

                        throw new ChannelClosedException();
                    }

                    currentState.Stream.Write(data, 0, length);
                    currentState.Stream.Flush();
                }
                finally
                {
                    if (lockTaken)
                        Monitor.Exit(_streamLock);
                }


                // Set last send timestamp
                UpdateSendTimestamp();
            }
            catch
            {
                if (doDisconnect)
                {
                    try
                    {
                        // Targets the channel's own stream, so Disconnect does nothing if a newer
                        // connection has already replaced it.
                        BeginDisconnect(channel.StreamState.Stream);
                    }
                    catch { }
                }
                
                if (!ignoreErrors)
                    throw;
            }
		}

		private void SendPacketDataBackground(object state)
		{
			// args holds the stream at [0], data at [1], length at [2], a done event at [3], and
			// [4] receives any exception; the event is set even on failure, so the waiter always
			// wakes.
			object[] args = (object[]) state;

			Stream stream = (Stream) args[0];
			byte[] data = (byte[]) args[1];
			int length = (int) args[2];
			ManualResetEvent waitUntilDone = (ManualResetEvent) args[3];

			try
			{
				stream.Write(data, 0, length);
			}
			catch(Exception e)
			{
				args[4] = e;
			}
			finally
			{
                waitUntilDone.Set();
			}
		}

        #region " Packet Reading "

        /// <summary>
        /// Carries one read loop's progress across async callbacks; the header buffer is reused,
        /// and a new packet buffer is made for each packet.
        /// </summary>
        private class ReadingState
        {
            public Stream Stream;
            public byte[] PacketHeader;
            public int PacketHeaderOffset;
            public byte[] PacketBuffer;
            public int PacketOffset;
            public int LastReadCount;

            public byte Flags;
            public int CommandID;
            public int PacketSize;

            public ReadingState(Stream stream)
            {
                Stream = stream;
                PacketHeader = new byte[PacketHeaderLength];
            }

            public bool ReadingHeader
            {
                get
                {
                    return (PacketHeaderOffset < PacketHeaderLength);
                }
            }

            public bool ReadingPacket
            {
                get
                {
                    return (PacketOffset < PacketSize);
                }
            }
        }
        
        /// <summary>
        /// Header layout, as parsed in ReadCallback: one flag byte, a 4-byte command ID, then a
        /// 4-byte total packet length that includes these 9 bytes.
        /// </summary>
        internal const int PacketHeaderLength = 9;
        
        private void BeginReading()
        {
            BeginReading(null);
        }

        private void BeginReading(ReadingState state)
        {
            if (state == null)
            {
                StreamState streamState = _streamState;
                if (streamState == null)
                    return;

                state = new ReadingState(streamState.Stream);
            }

            try
            {
                // Resetting the offset lets a reused state start the next header; the stream
                // captured when the loop began stays fixed for the loop's whole life.
                state.PacketHeaderOffset = 0;
                state.Stream.BeginRead(state.PacketHeader, 0, PacketHeaderLength, ReadCallback, state);
            }
            catch (Exception)
            {
                // If BeginRead itself fails, the loop ends and its stream is disconnected.
                BeginDisconnect(state.Stream);
            }
        }

        private void ReadCallback(IAsyncResult ar)
        {
            ReadingState state = (ReadingState)ar.AsyncState;

            try
            {
                state.LastReadCount = state.Stream.EndRead(ar);
                // EndRead returning 0 means the far side closed; no further read is scheduled.
                if (state.LastReadCount == 0)
                {
                    // All done, we have lost connection
                    BeginDisconnect(state.Stream);

                    return;
                }

                // Update reieve timestamp
                UpdateReceiveTimestamp();

                if (state.ReadingHeader)
                {
                    // Partial header read?
                    state.PacketHeaderOffset += state.LastReadCount;
                    // A header may arrive in pieces, e.g. 4 then 5 bytes: after the first callback
                    // the offset is 4, and the next read asks for the remaining 5.
                    if (state.ReadingHeader)
                    {
                        // Begin next header chunk read
                        state.Stream.BeginRead(state.PacketHeader, state.PacketHeaderOffset, PacketHeaderLength - state.PacketHeaderOffset, ReadCallback, state);
                        return;
                    }

                    // Build flags and CommandID
                    state.Flags = state.PacketHeader[0];
                    state.CommandID = BitConverter.ToInt32(state.PacketHeader, 1);
                    // The length field counts the header, so a value of 109 gives a 100-byte
                    // payload and 9 gives an empty payload that is processed at once; below 9 the
                    // size is negative, the allocation throws and the catch disconnects.
                    state.PacketSize = BitConverter.ToInt32(state.PacketHeader, sizeof(Int32) + sizeof(Byte)) - PacketHeaderLength;

                    // Build a new packet buffer
                    state.PacketBuffer = new byte[Math.Min(state.PacketSize, ChannelStream.WriteBufferSize)];
                    state.PacketOffset = 0;

                    // Dolphins? Sharks?  No we are packets!
                }
                else
                {
                    state.PacketOffset += state.LastReadCount;
                }

                // Drop into packet read mode?
                if (state.ReadingPacket)
                {
                    // Grow the packet buffer only as data actually arrives
                    if (state.PacketOffset == state.PacketBuffer.Length)
                        Array.Resize(ref state.PacketBuffer, (int)Math.Min((long)state.PacketSize, 2L * state.PacketBuffer.Length));

                    // Begin next packet chunk read
                    state.Stream.BeginRead(state.PacketBuffer, state.PacketOffset, state.PacketBuffer.Length - state.PacketOffset, ReadCallback, state);
                    return;
                }

                // If we finished a packet.  Call the processing method, reset the state packet and start reading a new one
                ProcessReadPacket(state.Stream, (ChannelFlags)state.Flags, state.CommandID, state.PacketBuffer);
                state.PacketBuffer = null;

                // Start the read process again
                BeginReading(state);
            }
            catch
            {
                // Any failure, including the ChannelClosedException thrown by ProcessReadPacket,
                // ends this loop and disconnects its stream.
                BeginDisconnect(state.Stream);
            }
        }

        /// <summary>
        /// Decodes the flags, finds or creates the target channel, feeds it the payload, and then
        /// passes new remote channels either to a ping echo or to accept callers.
        /// </summary>
        private void ProcessReadPacket(Stream stream, ChannelFlags flags, int cmdID, byte[] packetBuffer)
        {
            // We process the packet depending on the flags.
            bool closeThisEnd = ((flags & ChannelFlags.CloseFlag) == ChannelFlags.CloseFlag);
            bool closeChannel = (
                ((flags & ChannelFlags.CloseAllFlag) == ChannelFlags.CloseAllFlag) ||
                ((flags & ChannelFlags.CloseChannelFlag) == ChannelFlags.CloseChannelFlag));
            bool exceptionFlag = ((flags & ChannelFlags.ExceptionFlag) == ChannelFlags.ExceptionFlag);
            bool pingChannel = ((flags & ChannelFlags.PingChannel) == ChannelFlags.PingChannel);
            bool version1Protocol = ((flags & ChannelFlags.Version) == ChannelFlags.Version);
            bool isNewChannel = false;

            // Synch enter the stream state lock
            StreamState state = _streamState;
            // A packet from a stream that is no longer current is rejected; the throw ends that
            // stream's read loop through ReadCallback's catch.
            if (state == null ||
                !ReferenceEquals(state.Stream, stream))
            {
                throw new ChannelClosedException();
            }

            ChannelStream channel = null;
            // Close-flagged packets are matched only against local channels; if GetLocalStream
            // returns null, the packet is dropped.
            if (closeThisEnd)
            {
                // Becuase of version 1 gets confused (even if not actually sending close packets)
                // always return null if the channel is alreayd removed (and assume version 1).
                // Only syncronize over state.  Always return channel objects that are safe to
                // look at, even if they are not in the collections anymore.  Locals is closed
                // on recepts of actual close packets.  Remotes are closed on Read actions.
                channel = state.GetLocalStream(cmdID, closeChannel);
            }
            else
            {
                // Synch block the list for either adding or removing based upon the close flag.  
                // Always falls through... No point in exception handling.
                Monitor.Enter(state.RemoteChannelsSyncLock);
                try
                {
                    // For an unknown remote ID, a channel is created only for an exception packet,
                    // when this provider is Version1, or when the packet carries the Version flag;
                    // otherwise the packet is dropped.
                    if (!state.RemoteChannels.TryGetValue(cmdID, out channel))
                    {
                        // Only create a new channel for an exception packet, a version 1 packet, or when our local is a version 1 instance.
                        if (exceptionFlag || _implVersion < 2 || version1Protocol)
                        {
                            channel = new ChannelStream(this, state, cmdID, ChannelFlags.RemoteChannel, flags, -1);
                            isNewChannel = true;

                            // If we are not closing, then add it
                            if (!closeChannel)
                            {
                                // A channel that opens and closes in one packet is never
                                // registered, yet it still gets the data and is offered to accept
                                // callers.
                                state.RemoteChannels.Add(cmdID, channel);
                            }
                        }
                    }
                    else if (closeChannel)
                    {
                        // A closing packet removes a known remote channel from the map; the
                        // channel object still receives this last packet below.
                        state.RemoteChannels.Remove(cmdID);
                    }
                }
                finally
                {
                    Monitor.Exit(state.RemoteChannelsSyncLock);
                }
            }

            // Add the packet and flags.  channel will be null here if the remote channel didn't exist
            // and wasn't created, or for a local recepting closing packet where the channel didn't exist.
            try
            {
                if (channel != null)
                {
                    channel.AddPacketData(flags, packetBuffer);
                }
            }
            catch
            {
                // Terminal error, crash and burn
                BeginDisconnect(stream);
                // The rethrow reaches ReadCallback's catch, so no further read is started on this
                // stream.
                throw;
            }

            // Ping channel is an simple echo, so it gets a thread instead of the primary thus
            // losing priority and protecting the server.
            if (pingChannel)
            {
                // Only Enqueue ping packets on a new remote channel.
                if (isNewChannel)
                {
                    // Only a new ping channel queues the echo; later packets just feed the channel
                    // that the echo thread is already reading.
                    ThreadPool.UnsafeQueueUserWorkItem(ProcessPingChannel, channel);
                }
            }
            else if (isNewChannel)
            {
                // We added a new remote channel.
                // Give a copy to any listeners.  The channel has already read in the first packet so
                // there will always be something to read instantly.
                state.EnqueueNewRemoteChannel(channel);
            }
        }

        #endregion

        #region " PingChannel handling "

        private void ProcessPingChannel(object state)
        {
            ProcessPingChannel((ChannelStream)state);
        }

        private void ProcessPingChannel(ChannelStream channel)
        {
            try
            {
                // The outer catch swallows errors from WriteException or Close, so the pool thread
                // does not fail.
                try
                {
                    BinaryReader reader = new BinaryReader(channel);

                    // Read Length
                    int length = reader.ReadInt32();

                    // Read Data
                    byte[] data = new byte[Math.Min(length, ChannelStream.WriteBufferSize)];
                    int offset = 0;
                    int actual;

                    actual = channel.Read(data, offset, data.Length - offset);
                    while (actual > 0)
                    {
                        offset += actual;
                        // Reading stops once the declared length has arrived; a Read returning 0
                        // ends the loop early.
                        if (offset == length)
                            break;

                        if (offset == data.Length)
                            Array.Resize(ref data, (int)Math.Min((long)length, 2L * data.Length));

                        actual = channel.Read(data, offset, data.Length - offset);
                    }

                    // Write back
                    channel.Write(data, 0, length);
                    channel.Flush();
                }
                catch (Exception e)
                {
                    // Try writing an error
                    if (channel.CanWrite)
                    {
                        // Reports the failure back over the channel while it can still write.
                        channel.WriteException(e);
                    }
                }
                finally
                {
                    // Close this channel (not necessary, but a good idea to keep the channel count down)
                    channel.Close();
                }
            }
            catch { }
        }

        #endregion

        #region " Accept Remote Channels "

        public ChannelStream AcceptRemoteChannel()
        {
            StreamState state = _streamState;
            // Returns null when not connected; otherwise it blocks until a remote channel arrives,
            // or returns null once the state is disposed.
            if (state == null)
                return null;

            return state.AcceptRemoteChannel();
        }

        public IAsyncResult BeginAcceptRemoteChannel(AsyncCallback callback, object state)
        {
            StreamState sState = _streamState;
            if (sState == null)
                return StreamState.CreateNullAcceptRemoteChannelAsyncContext(callback, state);

            return sState.BeginAcceptRemoteChannel(callback, state);
        }

        public ChannelStream EndAcceptRemoteChannel(IAsyncResult result)
        {
            StreamState state = _streamState;
            // With no current state, this returns null even for a context that holds a channel;
            // with a newer state, StreamState.EndAcceptRemoteChannel closes that channel.
            if (state == null)
                return null;

            return state.EndAcceptRemoteChannel(result);
        }
        
        #endregion
    }
}
