/*
 * Stores a logical byte sequence inside another stream as chunks, each a two-byte length in
 * machine byte order followed by up to 65535 data bytes, ended by a zero-length chunk. In write
 * mode, bytes collect in a buffer that is written as one chunk when it fills, on Flush, or on
 * dispose. In read mode, the length headers are parsed to find the logical end without knowing the
 * total size in advance. Skipping the remaining chunks leaves the underlying stream just after the
 * end marker, so several embedded streams can sit back to back. Seeking works only in read mode
 * over a seekable stream, by walking chunks.
 */
using System;
using System.IO;

class EmbeddedStream : Stream
{
    // Size of 2 bytes = 65535 which is 2^16 - 1
    private const int MaxChunkSize = 65535;
    private const int ChunkLengthByteCount = 2;

    private OpenModes _mode;
    private Stream _stream;
    private bool _closeUnderlyingStream;
    /// <summary>
    /// Honoured in read mode only; write mode always writes the end marker on dispose.
    /// </summary>
    private bool _readToEndOnClose = true;

    /// <summary>
    /// Holds the underlying position at construction, or -1 when seeking is not possible;
    /// ResetStream returns here to move back across chunks.
    /// </summary>
    private long _underlyingStreamStartPosition;
    /// <summary>
    /// The logical position, counting data bytes only and excluding the length headers.
    /// </summary>
    private long _externalPosition;

    /// <summary>
    /// A value of -1 means no header has been read yet; 0 means the end marker was reached or the
    /// stream was marked invalid.
    /// </summary>
    private int _readChunkLength = -1;
    /// <summary>
    /// The offset within the current chunk. When it equals _readChunkLength, the next header must
    /// be read.
    /// </summary>
    private int _readChunkPosition = -1;
    private byte[] _readChunkLenBuffer;

    /// <summary>
    /// Holds two header bytes followed by up to MaxChunkSize data bytes, so that each chunk goes
    /// out in a single Write call.
    /// </summary>
    private byte[] _writeBuffer;
    private int _writeBufferLength;

    /// <summary>
    /// Reads to the end of the stream.
    /// </summary>
    /// <param name="stream">The stream to read to the end of.</param>
    public static void ReadToEnd(Stream stream)
    {
        EmbeddedStream es = new EmbeddedStream(stream, OpenModes.Read, false);
        es.ReadToEnd();
    }

    public EmbeddedStream(Stream stream, OpenModes mode, bool closeUnderlyingStream)
    {
        _stream = stream;
        _closeUnderlyingStream = closeUnderlyingStream;
        _mode = mode;
        // CanSeek reads _stream and _mode, so those are assigned first. In write mode, the start
        // position is never recorded.
        if (CanSeek)
        {
            _underlyingStreamStartPosition = _stream.Position;
        }
        else
        {
            _underlyingStreamStartPosition = -1;
        }
    }

    #region Properties

    public override bool CanRead
    {
        get { return _stream.CanRead && _mode == OpenModes.Read; }
    }

    /// <summary>
    /// Writes cannot seek.
    /// </summary>
    public override bool CanSeek
    {
        get { return _stream.CanSeek && _mode != OpenModes.Write; }
    }

    public override bool CanWrite
    {
        get { return _stream.CanWrite && _mode == OpenModes.Write; }
    }

    /// <summary>
    /// Indicates whether or not to read to the end of the embedded stream when the stream is closed.
    /// </summary>
    /// <remarks>By default, on read streams the stream will be read to the end when closed in case there is additional
    /// data in the underlying stream.  In some cases though, it may be desirable to not have to read to the end of
    /// the stream.</remarks>
    public bool ReadToEndOnClose
    {
        get { return _readToEndOnClose; }
        set
        {
            if (_mode != OpenModes.Read)
            {
                throw new InvalidOperationException("Valid on read streams only.");
            }
            _readToEndOnClose = value;
        }
    }

    /// <summary>
    /// Sets the length and position to 0 so that later AtEndOfStream calls report the end, then
    /// throws.
    /// </summary>
    void SignalInvalidStream()
    {
        _readChunkLength = 0;
        _readChunkPosition = 0;
        throw new InvalidStreamException();
    }

    /// <summary>
    /// Setting both chunk fields to -1 makes AtEndOfStream read the first header again.
    /// </summary>
    void ResetStream()
    {
        if (_underlyingStreamStartPosition == -1)
        {
            throw new NotSupportedException();
        }
        _stream.Position = _underlyingStreamStartPosition;
        _readChunkLength = -1;
        _readChunkPosition = -1;
        _externalPosition = 0;
    }

    /// <summary>
    /// Indicates whether the stream position is at the end of the embedded stream.
    /// </summary>
    /// <remarks>Do not check the underlying built in CanRead and Position properties as they will
    /// always equal true and -1, respectively, the end of the stream is never actually reached,
    /// only a logical end via chunk lengths.</remarks>
    public bool AtEndOfStream
    {
        get
        {
            CheckMode(OpenModes.Read);
            if (_readChunkLength == 0)
            {
                return true;
            }
            // The current chunk is used up, so the next header is read here. This getter therefore
            // advances the underlying stream.
            if (_readChunkPosition == _readChunkLength)
            {
                ReadNextChunkSize();
                if (_readChunkLength == 0)
                {
                    return true;
                }
            }
            return false;
        }
    }
    #endregion

    /// <summary>
    /// Zero bytes at a header position count as the end, the same as a zero-length chunk; a single
    /// byte throws.
    /// </summary>
    private void ReadNextChunkSize()
    {
        if (_readChunkLenBuffer == null)
        {
            _readChunkLenBuffer = new byte[ChunkLengthByteCount];
        }
        int bytesRead = ReadExactly(_readChunkLenBuffer, ChunkLengthByteCount);
        if (bytesRead == 0)
        {
            _readChunkLength = 0;
        }
        else if (bytesRead < ChunkLengthByteCount)
        {
            SignalInvalidStream();
        }
        else
        {
            // Decodes in machine byte order, matching BitConverter.GetBytes in Flush.
            _readChunkLength = BitConverter.ToUInt16(_readChunkLenBuffer, 0);
        }
        _readChunkPosition = 0;
    }

    /// <summary>
    /// Keeps reading until count bytes arrive or the underlying stream ends, and returns how many
    /// arrived; callers compare that with count.
    /// </summary>
    int ReadExactly(byte[] buffer, int count)
    {
        int countRemaining = count;
        int totalBytesRead;
        while (countRemaining > 0)
        {
            int bytesRead = _stream.Read(buffer, count - countRemaining, countRemaining);
            if (bytesRead == 0)
            {
                break;
            }
            countRemaining -= bytesRead;
        }
        totalBytesRead = count - countRemaining;
        return totalBytesRead;
    }

    /// <summary>
    /// Reads to the end without opening on the chunk.
    /// </summary>
    /// <remarks>This is used on close to close the underlying stream.</remarks>
    public void ReadToEnd()
    {
        byte[] buffer = null;
        while (!AtEndOfStream)
        {
            // A seekable stream skips the rest of the chunk by moving Position; otherwise the rest
            // is read into a scratch buffer the size of one full chunk.
            if (CanSeek)
            {
                _stream.Position += _readChunkLength - _readChunkPosition;
            }
            else
            {
                if (buffer == null)
                {
                    buffer = new byte[MaxChunkSize];
                }
                if (ReadExactly(buffer, _readChunkLength - _readChunkPosition) < _readChunkLength - _readChunkPosition)
                {
                    SignalInvalidStream();
                }
            }
            // The logical position also advances, so Position stays consistent after skipping.
            _externalPosition += _readChunkLength - _readChunkPosition;
            _readChunkPosition = _readChunkLength;
        }
    }

    public override int ReadByte()
    {
        if (AtEndOfStream)
        {
            return -1;
        }
        int value = _stream.ReadByte();
        if (value == -1)
        {
            SignalInvalidStream();
        }
        _readChunkPosition++;
        _externalPosition++;
        return value;
    }

    public override int Read(byte[] buffer, int offset, int count)
    {
        if (AtEndOfStream)
        {
            return 0;
        }
        int bytesToRead = count;
        // A read never crosses a chunk boundary. For example, with 10 bytes left in the chunk and
        // a count of 4096, at most 10 bytes are returned, and the next call moves on to the next
        // chunk.
        if (bytesToRead + _readChunkPosition > _readChunkLength)
        {
            bytesToRead = _readChunkLength - _readChunkPosition;
        }
        // A 0 inside a chunk means the data ended early, so the stream is marked invalid.
        int bytesRead = _stream.Read(buffer, offset, bytesToRead);
        if (bytesRead == 0)
        {
            SignalInvalidStream();
        }
        _readChunkPosition += bytesRead;
        _externalPosition += bytesRead;
        return bytesRead;
    }

    #region Write

    private void EnsureWriteBufferCreated()
    {
        if (_writeBuffer == null)
        {
            _writeBuffer = new byte[MaxChunkSize + ChunkLengthByteCount];
        }
    }

    public override void WriteByte(byte value)
    {
        CheckMode(OpenModes.Write);
        EnsureWriteBufferCreated();
        // Data starts after the two header bytes reserved at the front of the buffer.
        this._writeBuffer[_writeBufferLength + ChunkLengthByteCount] = value;
        _writeBufferLength++;
        _externalPosition++;
        CheckFlush();
    }

    public override void Write(byte[] buffer, int offset, int count)
    {
        CheckMode(OpenModes.Write);
        EnsureWriteBufferCreated();
        int countRemaining = count;
        int currentOffset = offset;
        while (countRemaining > 0)
        {
            int countToWrite = countRemaining;
            // Fills the buffer only up to MaxChunkSize. For example, with 65000 bytes buffered and
            // 1000 to write, 535 go in, the chunk is flushed, and the remaining 465 start a new
            // chunk.
            if (countToWrite + _writeBufferLength > MaxChunkSize)
            {
                countToWrite = MaxChunkSize - _writeBufferLength;
            }
            Buffer.BlockCopy(buffer, currentOffset, _writeBuffer, _writeBufferLength + ChunkLengthByteCount, countToWrite);
            _writeBufferLength += countToWrite;
            _externalPosition += countToWrite;
            countRemaining -= countToWrite;
            currentOffset += countToWrite;
            CheckFlush();
        }
    }

    void CheckFlush()
    {
        // A chunk is written only when full; partial chunks wait for Flush or Dispose.
        if (_writeBufferLength == MaxChunkSize)
        {
            Flush();
        }
    }

    /// <summary>
    /// Writes the buffered bytes as one chunk without flushing the underlying stream. Calling it
    /// mid-write produces a shorter chunk, which the reader handles like any other.
    /// </summary>
    public override void Flush()
    {
        CheckMode(OpenModes.Write);
        if (_writeBufferLength > 0)
        {
            // write chunk length
            Buffer.BlockCopy(BitConverter.GetBytes((ushort)_writeBufferLength), 0, _writeBuffer, 0, ChunkLengthByteCount);
            // write entire buffer that was prepped from the read stream
            _stream.Write(_writeBuffer, 0, _writeBufferLength + ChunkLengthByteCount);
            _writeBufferLength = 0;
        }
    }
    #endregion

    void CheckMode(OpenModes expectedMode)
    {
        if (expectedMode != _mode)
        {
            throw new InvalidOperationException(string.Format("The stream was opened in {0} mode.", _mode.ToString()));
        }
    }

    /// <summary>
    /// Write mode flushes the last partial chunk and then appends a zero-length header as the end
    /// marker. Read mode skips past that marker unless ReadToEndOnClose is false. Setting _stream
    /// to null makes a second Dispose skip this block.
    /// </summary>
    protected override void Dispose(bool disposing)
    {
        if (disposing && _stream != null)
        {
            if (_mode == OpenModes.Write)
            {
                Flush();
                // signal end of stream
                _stream.Write(BitConverter.GetBytes((ushort)0), 0, ChunkLengthByteCount);
            }
            else if (ReadToEndOnClose)
            {
                ReadToEnd();
            }
            if (_closeUnderlyingStream)
            {
                _stream.Close();
            }
            _stream = null;
        }
        base.Dispose(disposing);
    }

    /// <summary>
    /// In write mode, returns the count of bytes written so far. In read mode, it seeks past the
    /// remaining chunks to add up their sizes, then restores the position and chunk state, so a
    /// seekable stream is required.
    /// </summary>
    public override long Length
    {
        get 
        {
            if (_mode == OpenModes.Write)
            {
                return _externalPosition;
            }
            if (!CanSeek)
            {
                throw new InvalidOperationException();
            }
            long currentPosition = _stream.Position;
            long currentExternalPosition = _externalPosition;
            int currentReadChunkPosition = _readChunkPosition;
            int currentReadChunkLength = _readChunkLength;
            long length = _externalPosition; // set in case already at end of stream
            while (!AtEndOfStream)
            {
                // parse ahead the rest of the stream
                int bytesToRead = _readChunkLength - _readChunkPosition;
                _stream.Position += bytesToRead;
                _readChunkPosition += bytesToRead;
                length += bytesToRead;
            }
            _stream.Position = currentPosition;
            _externalPosition = currentExternalPosition;
            _readChunkPosition = currentReadChunkPosition;
            _readChunkLength = currentReadChunkLength;
            return length;
        }
    }

    public override long Position
    {
        get { return _externalPosition; }
        set
        {
            if (!CanSeek)
            {
                throw new InvalidOperationException();
            }
            if (value < 0)
            {
                throw new ArgumentException();
            }
            if (value < _externalPosition)
            {
                // A target inside the part of the current chunk already read is reached by moving
                // the underlying stream back directly; for example, going back 30 bytes from 100
                // bytes into a chunk moves it back 30. Otherwise the stream rewinds to the start
                // and walks forward.
                if (_externalPosition - value < _readChunkPosition)
                {
                    long difference = _externalPosition - value;
                    _stream.Position -= difference;
                    _externalPosition -= difference;
                    _readChunkPosition -= (int)difference;
                    return;
                }
                else
                {
                    // restart from beginning and move ahead
                    ResetStream();
                }
            }
            // Each pass moves within the current chunk or skips the rest of it, and AtEndOfStream
            // reads each next header.
            while (value != _externalPosition && !AtEndOfStream)
            {
                long difference = 0;
                if (_externalPosition + (_readChunkLength - _readChunkPosition) > value)
                {
                    difference = value - _externalPosition;
                }
                else
                {
                    difference = _readChunkLength - _readChunkPosition;
                }
                _stream.Position += difference;
                _externalPosition += difference;
                _readChunkPosition += (int)difference;
            }
            // Reached when the target lies beyond the logical end.
            if (_externalPosition != value)
            {
                throw new InvalidOperationException();
            }
        }
    }

    public override long Seek(long offset, SeekOrigin origin)
    {
        if (!CanSeek)
        {
            throw new InvalidOperationException();
        }
        switch (origin)
        {
            case SeekOrigin.Begin:
                Position = offset;
                break;
            case SeekOrigin.Current:
                Position += offset;
                break;
            case SeekOrigin.End:
                throw new NotSupportedException();
        }
        return Position;
    }

    public override void SetLength(long value)
    {
        throw new NotSupportedException();
    }

    public enum OpenModes { Read, Write }

    /// <summary>
    /// Thrown when the underlying data ends inside a header or a chunk.
    /// </summary>
    public class InvalidStreamException : ApplicationException
    {
        public InvalidStreamException()
            : base("Invalid or corrupted stream.")
        {
        }
    }
}
