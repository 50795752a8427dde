namespace ELBEFEN.Dravimex.Coms.Transmission
{
    using System;
    using System.IO;
    using System.Collections.Generic;
    using System.Reflection;
    using System.Threading;

    using DRWrappers;

    /// <summary>
    /// The <see cref="ChannelStream"/> exposes a <see cref="Stream"/> implementation that
    /// is linked with a remote <see cref="ChannelStream"/> that is operating on another
    /// <see cref="ChannelStreamProvider"/>.  The <see cref="ChannelStream"/> have identical
    /// Ids so that the remote can determine which stream remote stream 
    /// a given <see cref="ChannelStream"/>'s data should be sent to.
    /// </summary>
    public class ChannelStream : AsyncHelperStream
    {
        // Attributes
        internal const int MaxEffectiveReadTimeout = 21600000; // Six hours.
        /// <summary>
        /// Default packet size when the constructor is given zero or a negative buffer size;
        /// ReadAll also uses it as its chunk size.
        /// </summary>
        internal const int WriteBufferSize = 8192;

        // Custom Events
        public delegate void InfoOnlyEventHandler(object sender, InfoOnlyEventArgs e);
        public event InfoOnlyEventHandler InfoDataReceived;

        // Data Members
        private ChannelStreamProvider _provider;   // The parent provider
        private ChannelStreamProvider.StreamState _streamState;    // Shared state for parent.
        private int _id;  // The channels id, ideally should be the same between local and remote.

        // Writing Members
        private TSBool _closeCalled;  // Have we called our close on this end?  (Should send EOS)
        /// <summary>
        /// Flush threshold in bytes, measured on the whole packet including its 9-byte header, so a
        /// packet carries at most this minus 9 bytes of payload before it is sent.
        /// </summary>
        private int _writeBufferSize;
        private bool _firstWrite = true;
        private ByteBuffer _writeBuffer;            // Buffer for current packet
        private ChannelFlags _writeFlags;  // The flags that this stream is sending

        // Reading Members
        private AsyncHelperStream.ReadContext _waitingReadContext;
        private object _readLock = new object();
        private Queue<ReadPacketData> _readPacketQueue;
        private ReadPacketData _currentReadPacket;
        private int _currentReadOffset;
        private bool _eof;

        // Auto Flush Support
        private bool _autoFlush = false;


        /// <summary>
        /// Initialises the <see cref="ChannelStream"/>.
        /// </summary>
        /// <param name="id">The channel id</param>
        internal ChannelStream(
            ChannelStreamProvider provider, ChannelStreamProvider.StreamState streamState,
            int id, ChannelFlags initFlags, ChannelFlags flagsFromRemote, int bufferSize)
        {
            _provider = provider;
            _streamState = streamState;
            _id = id;

            if (bufferSize <= 0)
                _writeBufferSize = WriteBufferSize;
            else _writeBufferSize = bufferSize;

            _writeBuffer = new ByteBuffer(_writeBufferSize);
            // Header layout: byte 0 holds the flags, bytes 1-4 the channel id, bytes 5-8 the total
            // packet length. Payload always starts at offset 9.
            _writeBuffer.Position = 9; // Leave room for the channel flag and id.

            _writeFlags = initFlags;
            _readPacketQueue = new Queue<ReadPacketData>();
        }


        // Overrides
        protected override void Dispose(bool disposing)
        {
            this.Dispose(disposing, false);
        }

        /// <summary>
        /// With closedByRemote set, the final packet is not sent, so no end-of-stream goes back to
        /// a peer that already closed. The stream state is told of the disposal even if the flush
        /// throws.
        /// </summary>
        protected void Dispose(bool disposing, bool closedByRemote)
        {
            try
            {
                if (disposing)
                {
                    try
                    {
                        // ToggleValue returning true means this call is the one that marked the
                        // stream closed, so the finishing packet goes out at most once, whether
                        // Dispose or WriteException gets there first.
                        if (_closeCalled.ToggleValue(true))
                        {
                            if (!closedByRemote)
                                FlushPacket(true);
                        }
                    }
                    finally
                    {
                        if (_streamState != null)
                            _streamState.ChannelDisposed(this);
                    }
                }
            }
            catch { }
            finally
            {
                base.Dispose(disposing);
            }
        }

        /// <summary>
        /// The channel's provider
        /// </summary>
        public ChannelStreamProvider Provider { get { return _provider; } }

        /// <summary>
        /// The ChannelStreamProvider shared, synchronised state object.
        /// </summary>
        internal ChannelStreamProvider.StreamState StreamState { get { return _streamState; } }

        /// <summary>
        /// The channel's id.
        /// </summary>
        internal int ID { get { return _id; } }

        /// <summary>
        /// Returns True if the local end is the connector of this channel.
        /// </summary>
        internal bool IsLocalChannel { get { return (_writeFlags & ChannelFlags.IsLocal) == ChannelFlags.IsLocal; } }

        /// <summary>
        /// Returns True if the remote end is the connector of this channel.
        /// </summary>
        internal bool IsRemoteChannel { get { return (_writeFlags & ChannelFlags.IsRemote) == ChannelFlags.IsRemote; } }

        /// <summary>
        /// Flag to automatically flush the channel after write calls.
        /// </summary>
        public bool AutoFlush
        {
            get { return _autoFlush; }
            set { _autoFlush = value; }
        }

        /// <summary>
        /// If the Close() method has been called for this channel.
        /// </summary>
        internal bool IsClosing { get { return _closeCalled.Value; } }

        /// <summary>
        /// Sets the ChannelStreams's outgoing flags.
        /// </summary>
        internal void SetWriteFlag(ChannelFlags flag)
        {
            _writeFlags |= flag;
        }

        /// <summary>
        /// Gets or sets the ChannelStream's write flags.
        /// </summary>
        internal ChannelFlags WriteFlags
        {
            get { return _writeFlags; }
            set { _writeFlags = value; }
        }


        #region Writing

        public override IAsyncResult BeginWrite(byte[] buffer, int offset, int count, AsyncCallback callback, object state)
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// Writes a single byte to the packet buffer.
        /// </summary>
        /// <param name="value">The byte to be written</param>
        public override void WriteByte(byte value)
        {
            // The buffer is dropped once the final packet is sent, so writes after close must be
            // refused here, before they reach it.
            if (_closeCalled.Value)
                throw new ChannelClosedException();

            _writeBuffer.WriteByte(value);
            CheckPacketFlush();
        }


        /// <summary>
        /// Writes the given buffer to the packet buffer.
        /// </summary>
        /// <param name="buffer">The buffer to be written.</param>
        /// <param name="offset">The first byte of the buffer to write.</param>
        /// <param name="count">The number of bytes to copy from the buffer.</param>
        public override void Write(byte[] buffer, int offset, int count)
        {
            if (_closeCalled.Value)
                throw new ChannelClosedException();

            _writeBuffer.Write(buffer, offset, count);
            CheckPacketFlush();
        }

        /// <summary>
        /// Writes the stream's exception to the buffer and then flushes the buffer.
        /// </summary>
        /// <param name="ex">The exception to be written.</param>
        public void WriteException(Exception ex)
        {
            // An exception packet also closes the stream. Once the stream is closing, later calls
            // and Dispose send nothing more.
            if (_closeCalled.ToggleValue(true))
            {
                // Setup the packet to be sent.
                byte[] exceptionData = GetWriteException(ex);
                // Anything written but not yet flushed is replaced by the exception data. Only the
                // 9 header bytes are kept.
                _writeBuffer.Length = 9 + exceptionData.Length;
                _writeBuffer.SetData(9, exceptionData);

                _writeFlags |= ChannelFlags.IsException;

                FlushPacket(true);
            }
        }

        /// <summary>
        /// Called after every write to make sure the packet is sent if it's time to do so.
        /// </summary>
        private void CheckPacketFlush()
        {
            // While closing, only the finishing flush may send. A full buffer or AutoFlush with
            // pending payload triggers a send.
            if (!IsClosing &&
                ((_writeBuffer.Length >= _writeBufferSize) ||
                (AutoFlush && (WritePacketDataLength > 0))))
            {
                FlushPacket();
            }
        }

        /// <summary>
        /// The length of the current write packet.
        /// </summary>
        private int WritePacketDataLength { get { return _writeBuffer.Length - 9; } }

        /// <summary>
        /// Flushes any data that is waiting to be sent.
        /// </summary>
        public override void Flush()
        {
            FlushPacket();
        }

        /// <summary>
        /// Send any waiting packet data.
        /// </summary>
        private void FlushPacket()
        {
            FlushPacket(false);
        }

        /// <summary>
        /// Handles the sending of the waiting packet data.
        /// </summary>
        /// <param name="finishing">Sets the stream as finishing.</param>
        private void FlushPacket(bool finishing)
        {
            // If we're closing, this has already been taken care of.  And if we're not
            // closing but have no data in the buffer, there's no reason to force a
            // flush either.  If this is the last packet of this stream though, we do it anyway.
            if (IsClosing && !finishing)
                return;
            // Once closing, a packet with an empty payload still goes out so the remote sees
            // IsFinished.
            if ((!IsClosing) && (WritePacketDataLength == 0))
                return;
            
            ChannelFlags flags;
            bool lastPacket;

            // The lock object is the current write buffer, so packet building and sending here are
            // serialised with SendInfoOnlyData.
            lock (SendLock)
            {
                flags = _writeFlags;

                if (IsClosing)
                    flags |= ChannelFlags.IsFinished;

                // Only the first packet on the channel, data or info, carries HasStreamInfo.
                if (_firstWrite)
                {
                    flags |= ChannelFlags.HasStreamInfo;
                    _firstWrite = false;
                }

                _writeBuffer.Data[0] = (byte)flags;
                _writeBuffer.SetData(1, BitConverter.GetBytes(ID));
                // The length field counts the header too. For example, 100 payload bytes give a
                // value of 109.
                _writeBuffer.SetData(5, BitConverter.GetBytes(_writeBuffer.Length));

                // The packet is marked last only when a finishing flush has no payload left, such
                // as on Dispose after all data was flushed.
                lastPacket = (finishing && _writeBuffer.Length == 9);
                Provider.SendPacketData(this, _writeBuffer.Data, _writeBuffer.Length, lastPacket);
                _writeBuffer.SetPositionAndLength(9);

                // Nulling the buffer also nulls SendLock, so SendInfoOnlyData refuses to send
                // after close.
                if (IsClosing)
                    _writeBuffer = null;
            }
        }

        /// <summary>
        /// Becomes null after the final packet has been sent.
        /// </summary>
        private object SendLock { get { return _writeBuffer; } }

        /// <summary>
        /// Send informaion that should not be included in the Read data.  Useful for behavior
        /// like IP Address changes that should be handled, but not included in the data.
        /// </summary>
        public void SendInfoOnlyData(byte[] infoData, int offset, int length)
        {
            // Copy to avoid threading issues.
            byte[] buffer = new byte[9 + length];
            // The header is built in a private array so the write buffer holding pending data is
            // left untouched.
            Buffer.BlockCopy(infoData, offset, buffer, 9, length);

            // Setup lock so we can send the next packet when the current
            // one is completely sent.
            object sendLock = this.SendLock;
            if (sendLock == null)
                throw new InvalidOperationException("The stream has been closed.");
            lock (sendLock)
            {
                ChannelFlags flags = _writeFlags | ChannelFlags.IsInfo;
                if (_firstWrite)
                {
                    flags |= ChannelFlags.HasStreamInfo;
                    _firstWrite = false;
                }

                buffer[0] = (byte)flags;
                Buffer.BlockCopy(BitConverter.GetBytes(ID), 0, buffer, 1, 4);
                Buffer.BlockCopy(BitConverter.GetBytes(buffer.Length), 0, buffer, 5, 4);

                // This is checked again inside the lock, because closing may have finished after
                // SendLock was read.
                if (IsClosing || base.Disposed)
                    throw new InvalidOperationException("The stream is closed or closing.");
                Provider.SendPacketData(this, buffer, buffer.Length, false);
            }
        }
        #endregion

        #region Reading

        /// <summary>
        /// Flag to indicate if the channel is readable locally.
        /// </summary>
        public override bool CanRead { get { return true; } }

        /// <summary>
        /// Flag to indicate if the channel is writable locally.
        /// </summary>
        public override bool CanWrite { get { return !IsClosing; } }

        /// <summary>
        /// Called to perform a read operation.
        /// </summary>
        /// <param name="readContext"></param>
        protected override void OnBeginRead(AsyncHelperStream.ReadContext readContext)
        {
            bool performRead = false;

            lock (_readLock)
            {
                // Queued data, leftover data or end-of-file are all served at once. Otherwise the
                // read is held until EnqueueReadData supplies data.
                if (_currentReadPacket != null || _readPacketQueue.Count > 0 || _eof)
                {
                    // Since we already have data stored, process it on the 
                    // caller's thread.
                    performRead = true;
                }
                else
                {
                    // Otherwise, save the readContext and finish later.
                    _waitingReadContext = readContext;
                }
            }

            if (performRead)
            {
                PerformRead(readContext);
            }
        }

        private void PerformRead(AsyncHelperStream.ReadContext readContext)
        {
            try
            {
                Exception ex = null;
                int read = PerformRead(readContext.Buffer, readContext.Offset, readContext.Count, ref ex);
                if (ex != null)
                    readContext.SetResult(ex);
                else readContext.SetResult(read);
            }
            catch (Exception ex)
            {
                readContext.SetResult(ex);
            }
        }

        /// <summary>
        /// Performs the read of the channel's occassionally blocking stream.
        /// </summary>
        /// <param name="buffer"></param>
        /// <param name="offset"></param>
        /// <param name="count"></param>
        /// <returns></returns>
        private int PerformRead(byte[] buffer, int offset, int count, ref Exception ex)
        {
            int totalRead = 0;

            // First, let's see if we have leftover data from the last packet.
            if (_currentReadPacket != null)
            {
                // The maximum amount to read from the current packet.
                int read = count;
                if (read > _currentReadPacket.Data.Length - _currentReadOffset)
                    read = _currentReadPacket.Data.Length - _currentReadOffset;
                Buffer.BlockCopy(_currentReadPacket.Data, _currentReadOffset, buffer, offset,
                    read);
                totalRead += read;
                _currentReadOffset += read;
                // When the leftover packet is used up but the caller wants more, reading carries
                // on from the queue.
                if (_currentReadOffset == _currentReadPacket.Data.Length)
                {
                    _currentReadPacket = null;
                    if (count == totalRead)
                        return totalRead;
                }
                else return totalRead;
            }

            ReadPacketData packetData;
            while (!_eof)
            {
                packetData = null;
                bool multipleItemsInQueue = false;

                lock (_readLock)
                {
                    // This returns a partial count, possibly 0, when the queue is empty.
                    // OnBeginRead only calls here when something is pending.
                    if (_readPacketQueue.Count == 0)
                        return totalRead;

                    packetData = _readPacketQueue.Dequeue();
                    multipleItemsInQueue = _readPacketQueue.Count > 0;
                }

                // A null entry is the end-of-stream marker that EnqueueReadData queues on close.
                if (packetData == null)
                {
                    _eof = true;
                    return totalRead;
                }

                // A remote error discards any bytes already copied in this call and ends the
                // stream. Later reads return 0.
                if (packetData.Exception != null)
                {
                    _eof = true;
                    ex = packetData.Exception;
                    return 0;
                }

                int read = count - totalRead;
                if (read > packetData.Data.Length)
                    read = packetData.Data.Length;

                Buffer.BlockCopy(packetData.Data, 0, buffer, offset + totalRead, read);
                totalRead += read;

                // If we didn't fill up the buffer, we need to store the rest of this data.
                if (read < packetData.Data.Length)
                {
                    _currentReadPacket = packetData;
                    _currentReadOffset = read;
                    return totalRead;
                }

                // Stops after the first packet unless more packets were already queued when it was
                // taken.
                if ((count == totalRead) || (!multipleItemsInQueue))
                    break;
            }

            return totalRead;
        }

        /// <summary>
        /// Sets the channel to EOF.
        /// </summary>
        internal void SetReadClose()
        {
            EnqueueReadData(null, true);
        }

        /// <summary>
        /// Adds data to the read queue.
        /// </summary>
        /// <param name="data">The data to be added to the channel read queue, or null if no data.</param>
        internal void AddPacketData(ChannelFlags flags, byte[] data)
        {
            // Handle exceptions.
            if ((flags & ChannelFlags.IsException) == ChannelFlags.IsException)
            {
                // The exception packet is also handled as normal data below, so it can queue a
                // second end marker when IsFinished is set. The first marker ends reading.
                SetReadException(ReadException(data));
            }

            // Handle Informational only data.
            if ((flags & ChannelFlags.IsInfo) == ChannelFlags.IsInfo)
            {
                // Info handlers run on the thread pool. Exceptions they throw are swallowed in
                // ProcessReceiveInfoOnlyPacket.
                ThreadPool.UnsafeQueueUserWorkItem(new WaitCallback(ProcessReceiveInfoOnlyPacket), data);
                return;
            }

            bool close = (flags & ChannelFlags.IsFinished) == ChannelFlags.IsFinished;
            // Empty packets without IsFinished are dropped, so no zero-length entry ever reaches a
            // reader.
            if (close || ((data != null) && (data.Length > 0)))
                EnqueueReadData(((data != null) && (data.Length > 0)) ? new ReadPacketData(data) : null, close);
        }

        private void SetReadException(Exception ex)
        {
            EnqueueReadData(new ReadPacketData(ex), true);
        }

        private void EnqueueReadData(ReadPacketData readData, bool close)
        {
            AsyncHelperStream.ReadContext performRead = null;
            lock (_readLock)
            {
                if (readData != null)
                    _readPacketQueue.Enqueue(readData);
                if (close)
                    _readPacketQueue.Enqueue(null);

                // The waiting read is taken inside the lock and served outside it, so it is
                // completed at most once.
                performRead = _waitingReadContext;
                _waitingReadContext = null;
            }

            if (performRead != null)
            {
                PerformRead(performRead);
            }
        }

        /// <summary>
        /// Blocks until Read returns 0, which happens at end-of-stream. A remote exception arrives
        /// as a thrown error from Read.
        /// </summary>
        public byte[] ReadAll()
        {
            MemoryStream stream = new MemoryStream();
            byte[] buffer = new byte[WriteBufferSize];
            int read = Read(buffer, 0, buffer.Length);
            while (read > 0)
            {
                stream.Write(buffer, 0, read);
                read = Read(buffer, 0, buffer.Length);
            }

            return stream.ToArray();
        }

        private void ProcessReceiveInfoOnlyPacket(object state)
        {
            try
            {
                byte[] data = ((byte[])state);
                OnInfoDataReceived(new InfoOnlyEventArgs(data));
            }
            catch
            {
            }
        }

        protected virtual void OnInfoDataReceived(InfoOnlyEventArgs e)
        {
            if (this.InfoDataReceived != null)
                this.InfoDataReceived(this, e);
        }
        #endregion

        #region Properties

        public override bool CanSeek { get { return false; } }

        public override bool CanTimeout { get { return false; } }

        public override int ReadTimeout
        {
            get { return 0; }
            set { }
        }

        public override int WriteTimeout
        {
            get { return 0; }
            set {  }
        }

        public override long Position
        {
            get
            {
                throw new NotSupportedException();
            }
            set
            {
                throw new NotSupportedException();
            }
        }


        public override long Length { get { throw new NotSupportedException(); } }

        public override long Seek(long offset, SeekOrigin origin)
        {
            throw new NotSupportedException();
        }

        public override void SetLength(long value)
        {
            throw new NotSupportedException();
        }
        #endregion

        #region Stream Info

        internal static byte[] GetWriteException(Exception ex)
        {
            // For now, we'll just write the string representation of the exception.
            // However, eventually we may do more complicated stuff like specific
            // exceptions and serializable ones.
            MemoryStream stream = new MemoryStream();
            BinaryWriter bw = new BinaryWriter(stream);
            // The wire format is the assembly-qualified type name followed by the message, both as
            // BinaryWriter length-prefixed strings. ReadException reads them in that order.
            bw.Write(ex.GetType().AssemblyQualifiedName);
            bw.Write(ex.Message);

            return stream.ToArray();
        }

        internal static Exception ReadException(byte[] data)
        {
            MemoryStream stream = new MemoryStream(data);
            stream.Position = 0;

            BinaryReader br = new BinaryReader(stream);
            string typeName = br.ReadString();
            string message = br.ReadString();

            try
            {
                // The lookup is case-insensitive and returns null rather than throwing when the
                // type is missing.
                Type exceptionType = Type.GetType(typeName, false, true);

                // If the type doesn't exist in the remote's assembly, over a default.
                if (exceptionType == null)
                    return GetDefaultException(message);

                // Only exception types may be created from remote data.
                if (!typeof(Exception).IsAssignableFrom(exceptionType))
                    return GetDefaultException(message);

                // Self-describing exceptions are built with their parameterless constructor,
                // public or not, and then given the message.
                if ((typeof(IStreamReadableException)).IsAssignableFrom(exceptionType) && exceptionType.IsSubclassOf(typeof(Exception)))
                {
                    // For exceptions that can handle and read their own stream data.
                    ConstructorInfo ci = exceptionType.GetConstructor(BindingFlags.Instance |
                        BindingFlags.NonPublic | BindingFlags.Public, null, Type.EmptyTypes, null);
                    if (ci == null)
                        return GetDefaultException(message);
                    IStreamReadableException ex = (IStreamReadableException)ci.Invoke(null);
                    ex.SetExceptionInfo(message);
                    return (Exception)ex;
                }
                else
                {
                    // Attempt to read the exception that takes just a string.

                    ConstructorInfo ciWithMessage = exceptionType.GetConstructor(new Type[] { typeof(string) });
                    if (ciWithMessage == null)
                    {
                        // If there wasn't a message constructor try to read out the exception with a
                        // default constructor and hope that it sets its Message with that string
                        // automaticaly.
                        ConstructorInfo ciDefault = exceptionType.GetConstructor(Type.EmptyTypes);
                        if (ciDefault == null)
                            return GetDefaultException(message);

                        Exception exTest = (Exception)ciDefault.Invoke(null);
                        // A default-constructed exception is used only if its own Message already
                        // equals the remote message. Otherwise the message would be lost.
                        if (exTest.Message != message)
                            return GetDefaultException(message);

                        return exTest;
                    }
                    else return (Exception)ciWithMessage.Invoke(new object[] { message });
                }
            }
            catch { }

            // Reached when construction or SetExceptionInfo throws. Malformed data in the two
            // ReadString calls throws before this point and is not caught.
            return GetDefaultException(message);
        }

        private static Exception GetDefaultException(string message)
        {
            return new ApplicationException(message);
        }
        #endregion
        
        /// <summary>
        /// Holds either data or an exception, never both. A null entry in the queue stands for
        /// end-of-stream.
        /// </summary>
        private class ReadPacketData
        {
            public byte[] Data;
            public Exception Exception;

            public ReadPacketData(byte[] data)
            {
                Data = data;
            }

            public ReadPacketData(Exception ex)
            {
                Exception = ex;
            }
        }

        public class InfoOnlyEventArgs
        {
            public readonly byte[] Data;

            public InfoOnlyEventArgs(byte[] data)
            {
                this.Data = data;
            }
        }
    }
}
