/*
 * Write only appends to _writeBuffer under _writeLock, and WriteBlock, called from Write or Flush
 * under the same lock, deflates that buffer into one framed block on the underlying stream. Reads
 * work on different state: _readBlock and _readOffset hold the inflated block now being served.
 * OnBeginRead copies from that block while bytes remain. Otherwise it starts a BlockReader, which
 * chains asynchronous reads of the header and then the body through its callback. It then inflates
 * the body, installs it as the owner's current block and completes the caller's ReadContext.
 */
using System;
using System.IO;
using System.IO.Compression;

namespace ELBEFEN.Dravimex.Coms.Compression.Streams
{
    /// <summary>
    /// A duplex stream that compresses what is written to the underlying stream and decompresses
    /// what is read from it. Written data is held until Flush (or until the buffer is full) and
    /// then sent as one independently deflated block, so each Flush makes everything written so
    /// far readable by the peer. A block is [int32 compressed length][int32 raw length][data].
    /// Both ends of a connection must use this class.
    /// </summary>
    public class CompressionStream : AsyncHelperStream
    {
        /// <summary>
        /// Two int32 fields, compressed length then raw length, written and read with BitConverter,
        /// so their byte order follows the machine's.
        /// </summary>
        private const int HeaderLength = 8;
        /// <summary>
        /// Write sends a block as soon as the buffered raw data reaches this size, but one large
        /// Write is not split: a 100000-byte write into an empty buffer goes out as a single block
        /// of 100000 raw bytes.
        /// </summary>
        private const int MaxBlockLength = 65536;

        private readonly Stream _stream;
        private readonly CompressionLevel _level;
        private readonly object _writeLock = new object();
        private MemoryStream _writeBuffer = new MemoryStream();

        private byte[] _readBlock;
        private int _readOffset;

        public CompressionStream(Stream stream, int level)
        {
            Utils.ValidateCompressionLevel(level);
            _stream = stream;
            // Levels up to 3 map to Fastest; any higher level that passes validation maps to
            // Optimal.
            _level = level <= 3 ? CompressionLevel.Fastest : CompressionLevel.Optimal;
        }

        protected override void OnDispose()
        {
            try
            {
                // Close errors are swallowed so Dispose still reaches the base class;
                // AsyncHelperStream already makes this run only once.
                _stream.Close();
            }
            catch
            {
            }
        }

        #region Writing

        public override void Write(byte[] buffer, int offset, int count)
        {
            lock (_writeLock)
            {
                _writeBuffer.Write(buffer, offset, count);
                if (_writeBuffer.Length >= MaxBlockLength)
                    WriteBlock();
            }
        }

        public override void Flush()
        {
            lock (_writeLock)
            {
                WriteBlock();
                _stream.Flush();
            }
        }

        private void WriteBlock()
        {
            int rawLength = (int)_writeBuffer.Length;
            if (rawLength == 0)
                return;

            MemoryStream compressed = new MemoryStream();
            // Zero bytes reserve room for the header, which is patched in once the compressed size
            // is known.
            compressed.Write(new byte[HeaderLength], 0, HeaderLength);
            // Disposing the DeflateStream writes its final data, and leaveOpen true keeps
            // compressed usable afterwards.
            using (DeflateStream deflate = new DeflateStream(compressed, _level, true))
                deflate.Write(_writeBuffer.GetBuffer(), 0, rawLength);

            // GetBuffer avoids a copy but may be longer than the data, so blockLength and not the
            // array length bounds the write.
            byte[] block = compressed.GetBuffer();
            int blockLength = (int)compressed.Length;
            // The length field excludes the header: an 8-byte header plus 20 deflated bytes gives
            // blockLength 28 and stores 20.
            Buffer.BlockCopy(BitConverter.GetBytes(blockLength - HeaderLength), 0, block, 0, 4);
            Buffer.BlockCopy(BitConverter.GetBytes(rawLength), 0, block, 4, 4);
            _stream.Write(block, 0, blockLength);
            // Clearing only after a successful write means a failing underlying write leaves the
            // data buffered.
            _writeBuffer.SetLength(0);
        }

        #endregion

        #region Reading

        protected override void OnBeginRead(ReadContext readContext)
        {
            // A read may return fewer bytes than Count, because it never spans two blocks.
            if (_readBlock != null && _readOffset < _readBlock.Length)
                readContext.SetResult(CopyFromBlock(readContext));
            else
                new BlockReader(this, readContext).ReadHeader();
        }

        private int CopyFromBlock(ReadContext readContext)
        {
            // Example: Count 100, a 250-byte block and _readOffset 200 copy 50 bytes and leave the
            // block used up.
            int count = Math.Min(readContext.Count, _readBlock.Length - _readOffset);
            Buffer.BlockCopy(_readBlock, _readOffset, readContext.Buffer, readContext.Offset, count);
            _readOffset += count;
            return count;
        }

        /// <summary>
        /// Reads one block from the underlying stream without blocking a thread, inflates it and
        /// then serves the pending read from it. Empty blocks are skipped.
        /// </summary>
        private class BlockReader
        {
            private readonly CompressionStream _owner;
            private readonly ReadContext _readContext;
            private byte[] _buffer = new byte[HeaderLength];
            private int _offset;
            private bool _readingHeader = true;
            private int _rawLength;

            public BlockReader(CompressionStream owner, ReadContext readContext)
            {
                _owner = owner;
                _readContext = readContext;
            }

            public void ReadHeader()
            {
                // Resetting here lets the same BlockReader start over after an empty block,
                // because _buffer may by then hold a body.
                _buffer = new byte[HeaderLength];
                _offset = 0;
                _readingHeader = true;
                BeginRead();
            }

            private void BeginRead()
            {
                try
                {
                    // Each call asks only for the bytes still missing, and ReadCallback may run
                    // inline or on another thread.
                    _owner._stream.BeginRead(_buffer, _offset, _buffer.Length - _offset, ReadCallback, null);
                }
                catch (Exception ex)
                {
                    _readContext.SetResult(ex);
                }
            }

            private void ReadCallback(IAsyncResult ar)
            {
                try
                {
                    int read = _owner._stream.EndRead(ar);
                    if (read <= 0)
                    {
                        // End of stream between blocks is a clean end; inside a block it is not.
                        if (_readingHeader && _offset == 0)
                            _readContext.SetResult(0);
                        else
                            _readContext.SetResult(new EndOfStreamException());
                        return;
                    }

                    _offset += read;
                    // Partial reads are normal on streams such as sockets, so reading goes on
                    // until the header or body buffer is full.
                    if (_offset < _buffer.Length)
                    {
                        BeginRead();
                        return;
                    }

                    if (_readingHeader)
                    {
                        int compressedLength = BitConverter.ToInt32(_buffer, 0);
                        _rawLength = BitConverter.ToInt32(_buffer, 4);
                        if (compressedLength < 0 || _rawLength < 0)
                            throw new InvalidDataException("Invalid compressed block header.");
                        // Returning 0 for an empty block would look like end of stream to the
                        // caller, so the reader goes on to the next header instead.
                        if (compressedLength == 0)
                        {
                            ReadHeader();
                            return;
                        }
                        _buffer = new byte[compressedLength];
                        _offset = 0;
                        _readingHeader = false;
                        BeginRead();
                        return;
                    }

                    byte[] block = new byte[_rawLength];
                    using (DeflateStream inflate = new DeflateStream(new MemoryStream(_buffer), CompressionMode.Decompress))
                    {
                        int total = 0;
                        while (total < _rawLength)
                        {
                            // DeflateStream.Read may return fewer bytes than asked, so the loop
                            // runs until the full raw length from the header is in.
                            int n = inflate.Read(block, total, _rawLength - total);
                            if (n <= 0)
                                throw new InvalidDataException("The compressed block is shorter than its header says.");
                            total += n;
                        }
                    }

                    if (_rawLength == 0)
                    {
                        ReadHeader();
                        return;
                    }
                    // The block becomes the stream's current block, so later OnBeginRead calls
                    // serve its remaining bytes without touching the underlying stream.
                    _owner._readBlock = block;
                    _owner._readOffset = 0;
                    _readContext.SetResult(_owner.CopyFromBlock(_readContext));
                }
                catch (Exception ex)
                {
                    _readContext.SetResult(ex);
                }
            }
        }

        #endregion

        #region Stream members

        public override bool CanRead
        {
            // Read and write capability mirror the wrapped stream; seeking is never supported
            // because the data is framed.
            get { return _stream.CanRead; }
        }

        public override bool CanSeek
        {
            get { return false; }
        }

        public override bool CanWrite
        {
            get { return _stream.CanWrite; }
        }

        public override long Length
        {
            get { throw new NotSupportedException(); }
        }

        public override long Position
        {
            get { throw new NotSupportedException(); }
            set { throw new NotSupportedException(); }
        }

        public override long Seek(long offset, SeekOrigin origin)
        {
            throw new NotSupportedException();
        }

        public override void SetLength(long value)
        {
            throw new NotSupportedException();
        }

        #endregion
    }
}
