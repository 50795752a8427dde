namespace ELBEFEN.Dravimex.Coms.Cryptography {
    using System;
    using System.IO;
    using System.Security.Cryptography;
    using ELBEFEN.Dravimex.Coms.PKI;

    /// <summary>
    /// This class is similar to the CryptoStream class in the System.Security.Cryptography namespace, however the
    /// behavior of this class and its supporting classes is different. In particular this class does not
    /// use the padding mechanism specified by the PaddingMode enumeration for the stored data, instead it writes the data
    /// in chunks. Each chunk stores the data length in 2 indicator bytes, followed by the data and by padding bytes that
    /// are filled according to the PaddingMode and skipped upon reading.
    /// </summary>
    public class CryptoStream : AsyncHelperStream {
        /// <summary>
        /// Every chunk starts with this many plaintext bytes holding the chunk's data length as a
        /// ushort in BitConverter byte order; reading takes the length from the same two bytes.
        /// </summary>
        const int BufferByteCount = 2; // used to store the length of currently stored data

        /// <summary>
        /// Largest data count per chunk. With a 16-byte block the full chunk is 8162 + 2 = 8164
        /// bytes, plus 28 padding bytes, which makes 8192. The ushort header can hold this value.
        /// </summary>
        const int DataBufferSize = 8162; // max bytes to store (2 * DataBufferSize + some block padding equals under 16K)

        System.IO.Stream _stream;

        bool _closeUnderlyingStream;

        PaddingMode _padding;

        /// <summary>
        /// Created lazily in Flush so streams that never use ISO10126 padding never allocate a
        /// generator.
        /// </summary>
        RandomNumberGenerator _rng; // only instantiated if/when ISO10126 is used for writing operation in a session

        ICryptoTransform _encryptor;
        ICryptoTransform _decryptor;

        /// <summary>
        /// Both write buffers and both read buffers are sized to this, so any chunk of at most
        /// DataBufferSize data bytes fits after header and padding are added.
        /// </summary>
        int _maxDataBufferLength; // max byte length for one padded buffer (BufferByteCount + DataBufferSize + padding bytes)

        byte[] _writeDataBuffer; // buffer (without padding) for writing data; this is not an output buffer, instance is only created when writing data
        int _writeDataBufferCount; // number of bytes written to the data buffer for writing
        byte[] _encryptOutput; // the encrypted output will be writtent to this buffer (pre-)allocated as a buffer

        byte[] _readDataBuffer; // decrypted buffer from the input stream for a given chunk
        int _readDataBufferIndex; // points to the current data index in the data buffer; after decryption the first two bytes stores the length
        /// <summary>
        /// A value of -1 makes Read and OnBeginRead decode a new chunk before copying.
        /// ReadFromCurrentChunk sets it back to -1 once a chunk is fully consumed.
        /// </summary>
        int _readDataBufferLength; // length of current decrypted buffer or -1 if not yet decrypted
        int _lastReadPaddingLength; // we need to remember/account how much encrypted data to skip in the input stream
        byte[] _decryptInput; // stores the encrypted input

        /// <summary>
        /// Once set, the read paths never touch the underlying stream again, and Read and
        /// OnBeginRead return 0 at once.
        /// </summary>
        TSBool _eof; // indicates that all of the input stream has been read (eof="end-of-file")

        public CryptoStream(System.IO.Stream stream, SymmetricKey key)
            : this(stream, key.CreateAlgorithm()) {
        }

        public CryptoStream(System.IO.Stream stream, SymmetricKey key, bool closeUnderlyingStream)
            : this(stream, key.CreateAlgorithm(), closeUnderlyingStream) {
        }

        public CryptoStream(System.IO.Stream stream, SymmetricAlgorithm encryptionAlgorithm)
            : this(stream, encryptionAlgorithm, encryptionAlgorithm.Key, encryptionAlgorithm.IV) {
        }

        public CryptoStream(System.IO.Stream stream, SymmetricAlgorithm encryptionAlgorithm, bool closeUnderlyingStream)
            : this(stream, encryptionAlgorithm, encryptionAlgorithm.Key, encryptionAlgorithm.IV, closeUnderlyingStream) {
        }

        public CryptoStream(System.IO.Stream stream, SymmetricAlgorithm encryptionAlgorithm, byte[] key, byte[] iv)
            : this(stream, encryptionAlgorithm, key, iv, true) {
        }

        /// <summary>
        /// The encryptor and decryptor share key and IV, so one instance can both write and read a
        /// stream with the same settings.
        /// </summary>
        public CryptoStream(System.IO.Stream stream, SymmetricAlgorithm encryptionAlgorithm, byte[] key, byte[] iv, bool closeUnderlyingStream) {
            _stream = stream;
            _closeUnderlyingStream = closeUnderlyingStream;

            _padding = encryptionAlgorithm.Padding;
            _encryptor = encryptionAlgorithm.CreateEncryptor(key, iv);
            _decryptor = encryptionAlgorithm.CreateDecryptor(key, iv);

            // The buffer length is worked out once from the largest possible chunk. Every smaller
            // chunk needs at most this many bytes, because the padding never exceeds two input
            // blocks.
            _maxDataBufferLength = GetBufferChunkLength(DataBufferSize);
        }

        /// <summary>
        /// Pending data is written, then the stream is closed, and failures while closing are swallowed, so the plaintext
        /// buffers below are still cleared. They are wiped because they hold decrypted or
        /// not-yet-encrypted data.
        /// </summary>
        protected override void OnDispose() {
            try {
                // release managed resources here:
                Flush(true);
            } finally {
                // release unmanaged resources here:
                try {
                    if (_closeUnderlyingStream) {
                        _stream.Close();
                    }
                } catch {
                }

                // Each buffer is null when that direction was never used, because both are
                // allocated lazily.
                if (_writeDataBuffer != null)
                    System.Array.Clear(_writeDataBuffer, 0, _writeDataBuffer.Length);
                if (_readDataBuffer != null)
                    System.Array.Clear(_readDataBuffer, 0, _readDataBuffer.Length);
                // wipeing _encryptOutput and _decryptInput is unnecessary
            }
        }

        /// <summary>
        /// Returns the size a buffer should have for encryption/decryption to include ammount of padding needed
        /// to make it a multiple of the InputBlockSize of the algorithm
        /// </summary>
        /// <param name="dataByteCount">Number of bytes used for actual data</param>
        /// <returns>Buffer size</returns>
        private int GetBufferChunkLength(int dataByteCount) {
            int paddingCount;
            return GetBufferChunkLength(dataByteCount, out paddingCount);
        }
        /// <summary>
        /// Returns the size a buffer should have for encryption/decryption to include ammount of padding needed
        /// to make it a multiple of the InputBlockSize of the algorithm
        /// </summary>
        /// <param name="dataByteCount">Number of bytes used for actual data</param>
        /// <param name="paddingCount">Output: number of bytes used as padding</param>
        /// <returns>Buffer size</returns>
        private int GetBufferChunkLength(int dataByteCount, out int paddingCount) {
            // Padding is one full block plus whatever fills the last partial block, so it is
            // always between one block and two blocks minus one byte. With a 16-byte block and 10
            // data bytes: total 12, r 12, padding 16 + 4 = 20, chunk 32. With 0 data bytes: total
            // 2, padding 30, chunk 32.
            int total = dataByteCount + BufferByteCount;
            int r = total % _encryptor.InputBlockSize;
            paddingCount = _encryptor.InputBlockSize + (_encryptor.InputBlockSize - r);

            return total + paddingCount;
        }

        /// <summary>
        /// A public Flush only emits a chunk when data is pending; empty chunks are produced only
        /// by the final form.
        /// </summary>
        public override void Flush() {
            Flush(false);
        }
        private void Flush(bool final) {
            if (_writeDataBuffer != null) { // nothing was written if _writeDataBuffer is null
                // With final set, a chunk is written even when it is empty, so a zero-length chunk
                // can end the stream.
                if (_writeDataBufferCount > 0 || final) {
                    // Encrypt:
                    // Write the number of bytes we're about to encrypt as a short (ushort) into the first two bytes of the data buffer:
                    System.Buffer.BlockCopy(BitConverter.GetBytes((ushort)_writeDataBufferCount), 0, _writeDataBuffer, 0, BufferByteCount);
                    // The remaining bytes are to be padded and they will be populated depending on the padding method.
                    // Padding bytes are skipped upon decryption.

                    // NOTE: For ISO10126 we could alternatively store the data in a buffer that is offset by a random number
                    //       of bytes and filled with random data. The first short field would still store the number of bytes
                    //       stored in the buffer.

                    // Get the buffer length
                    int paddingCount;
                    // blockCount here is a byte length, a whole multiple of InputBlockSize
                    // covering header, data and padding.
                    int blockCount = GetBufferChunkLength(_writeDataBufferCount, out paddingCount);

                    // Encrypt the data in the buffer:
                    if (paddingCount > 0) {
                        // The padding bytes stay in plaintext inside the chunk. The reader skips
                        // them by length, so their content does not affect reading.
                        switch (_padding) {
                            case PaddingMode.None: // Do nothing
                                break;
                            case PaddingMode.Zeros: // Data field to be completed with zeros
                                for (int i = _writeDataBufferCount + BufferByteCount; i < blockCount; i++)
                                    _writeDataBuffer[i] = 0;
                                break;
                            case PaddingMode.ANSIX923: // Padding with additional zeros except for the last padding byte with the padding count
                                for (int i = _writeDataBufferCount + BufferByteCount; i < blockCount - 1; i++)
                                    _writeDataBuffer[i] = 0;
                                // paddingCount never exceeds two blocks, so for usual block sizes
                                // it fits in a byte.
                                _writeDataBuffer[blockCount - 1] = (byte)paddingCount;
                                break;
                            case PaddingMode.ISO10126: // Padding with random data
                                if (_rng == null)
                                    _rng = RandomNumberGenerator.Create();
                                byte[] randomBytes = new byte[paddingCount];
                                _rng.GetBytes(randomBytes);
                                System.Buffer.BlockCopy(randomBytes, 0, _writeDataBuffer, _writeDataBufferCount + BufferByteCount, paddingCount);
                                break;
                            case PaddingMode.PKCS7: // Padding with bytes whose value is the padding count
                                for (int i = _writeDataBufferCount + BufferByteCount; i < blockCount; i++)
                                    _writeDataBuffer[i] = (byte)paddingCount;
                                break;
                        }
                    }

                    // Encrypt the buffer to the result buffer:
                    // Note: TransformFinalBlock cannot be used since it also tries to release the written buffer after success
                    int byteCount = _encryptor.TransformBlock(_writeDataBuffer, 0, blockCount, _encryptOutput, 0);
                    // TransformBlock is expected to output exactly what it was given, because the
                    // input is block-aligned. A mismatch would break the chunk framing, so it
                    // throws instead of writing a short chunk.
                    if (byteCount != blockCount)
                        throw new System.ApplicationException();
                    _stream.Write(_encryptOutput, 0, blockCount);
                    // The underlying stream is flushed after every chunk, so a reader on the other
                    // side can decode the chunk without waiting for more data.
                    _stream.Flush();

                    int flushedByteCount = _writeDataBufferCount;
                    _writeDataBufferCount = 0; // reset the write data buffer
                    // After a non-empty final chunk, one more empty chunk is written to act as a
                    // terminator. The recursion stops there because the count is now 0.
                    if (final && flushedByteCount > 0)
                        Flush(true);
                }
            }
        }

        public override void Write(byte[] buffer, int offset, int count) {
            // Allocate the write buffers if this is the first time we're writing:
            if (_writeDataBuffer == null) {
                // The two buffers are allocated on the first write only. Flush relies on
                // _writeDataBuffer staying null as the sign that nothing was ever written.
                _writeDataBuffer = new byte[_maxDataBufferLength];
                _encryptOutput = new byte[_maxDataBufferLength];
            }

            // Write the data to the write buffer; flush the buffer when it is full, however
            // there may be more data left in the buffer when this method returns
            int bytesLeftToWrite = count;
            int curSrcOffset = offset;
            while (bytesLeftToWrite > 0) {
                int curCount = bytesLeftToWrite;

                // The copy is capped so the data never exceeds DataBufferSize. For example, with
                // 8000 bytes already buffered and 500 incoming, 162 bytes are copied now and the
                // rest goes into the next chunk.
                if (curCount + _writeDataBufferCount > DataBufferSize)
                    curCount = DataBufferSize - _writeDataBufferCount;

                // Data starts after the two-byte header slot, which Flush fills in when the chunk
                // is encrypted.
                System.Buffer.BlockCopy(buffer, curSrcOffset, _writeDataBuffer, _writeDataBufferCount + BufferByteCount, curCount);
                _writeDataBufferCount += curCount;

                // A chunk is emitted as soon as it is full. A partial chunk stays buffered until
                // Flush is called.
                if (_writeDataBufferCount == DataBufferSize)
                    Flush();

                bytesLeftToWrite -= curCount;
                curSrcOffset += curCount;
            }
        }

        /// <summary>
        /// Returns the number of blocks required to read a given byte count from the stream.
        /// </summary>
        /// <param name="byteCount">Byte count</param>
        /// <returns>Number of blocks that need to be read to accommodate reading a byte count</returns>
        private int GetReadBlockCount(int byteCount) {
            // This is a ceiling division. For example, 20 bytes with a 16-byte block needs 2
            // blocks, and 32 bytes needs 2 blocks.
            int result = (byteCount / _decryptor.InputBlockSize) +
                ((byteCount % _decryptor.InputBlockSize) > 0 ? 1 : 0);
            return result;
        }

        private int ReadInputBlocks(int blockCount) {
            // NOTE: if changing this method, the (copied) code in here needs to be changed too:
            // - BeginReadInputBlocks

            int totalBlockSize = blockCount * _decryptor.InputBlockSize;

            // Without a callback the shared implementation always finishes synchronously, so Value
            // is never null here.
            return ReadInputBlocks(totalBlockSize, 0, null, null, null).Value;
        }

        /// <summary>
        /// Begins asynchronously reading a given amount of blocks
        /// </summary>
        /// <param name="blockCount"></param>
        /// <param name="callback"></param>
        /// <param name="callbackState"></param>
        private void BeginReadInputBlocks(int blockCount, ReadInputBlocksResultCallback callback, object callbackState) {
            int totalBlockSize = blockCount * _decryptor.InputBlockSize;

            ReadInputBlocks(totalBlockSize, 0, null, callback, callbackState);
        }

        /// <summary>
        /// Implementation of a synchronous and asynchronous read of encrypted blocks into the input buffer
        /// </summary>
        /// <param name="totalBlockSize">Number of bytes to read</param>
        /// <param name="totalRead">Number of bytes read so far</param>
        /// <param name="asyncResult">Async intermediate result</param>
        /// <param name="callback">Callback to use when the async operation has finished</param>
        /// <param name="callbackState">App-defined state</param>
        /// <returns>The total number of bytes read, or null if the asynchronous operation has not completed yet
        /// (callback will be called when it completes).</returns>
        private int? ReadInputBlocks(int totalBlockSize, int totalRead, int? asyncResult, ReadInputBlocksResultCallback callback, object callbackState) {
            // The same loop serves both modes. In async mode each stream read returns early and
            // resumes when the result comes back through asyncResult.
            bool isAsync = callback != null;

            do {
                int byteCount = 0;

                // The loop keeps reading until the full block-aligned amount arrives, because
                // partial blocks cannot be decrypted.
                if (!_eof.Value) { // If it is known that we are at the end of the input stream then don't read again
                    if (isAsync) {
                        // A value here is the byte count of the BeginRead that just completed. It
                        // is consumed once, so the next iteration issues a new read.
                        if (asyncResult.HasValue) {
                            byteCount = asyncResult.Value;
                            asyncResult = null;
                        } else {
                            // A local copy of the stream is taken so the null check and the
                            // BeginRead call use the same reference.
                            System.IO.Stream stream = _stream;
                            if (stream == null) {
                                byteCount = 0;
                            } else {
                                ReadInputBlocksState state = new ReadInputBlocksState(this, stream, totalBlockSize, totalRead, callback, callbackState);
                                stream.BeginRead(_decryptInput, totalRead, totalBlockSize - totalRead, new AsyncCallback(state.StreamReadAsyncCallback), state);
                                return null; // We will be called back by StreamReadAsyncCallback
                            }
                        }
                    } else {
                        byteCount = _stream.Read(_decryptInput, totalRead, totalBlockSize - totalRead);
                    }
                }

                // A zero-byte read marks end of stream. The
                // count read so far is still returned and may be short of a whole block.
                if (byteCount == 0) {
                    _eof.Value = true;
                    break;
                }

                totalRead += byteCount;
            } while (totalRead != totalBlockSize);

            if (isAsync) {
                // In async mode, completion is reported only through the callback; the return
                // value is ignored by BeginReadInputBlocks.
                callback(callbackState, totalRead);
            }

            return totalRead;
        }

        /// <summary>
        /// This callback type is used to execute code when ReadInputBlocks has processed all asynchronous
        /// operations and has finished the entire operation.
        /// </summary>
        private delegate void ReadInputBlocksResultCallback(object state, int result);

        /// <summary>
        /// Internal state object that helps passing state information from a call to ReadInputBlocks
        /// to a ReadInputBlocksResultCallback method.
        /// </summary>
        private class ReadInputBlocksState {
            public CryptoStream Owner; // The instance that is reading
            public System.IO.Stream _stream; // The underlying stream to read from
            public readonly int TotalBlockSize; // The expected total size to complete the read operation
            public readonly int TotalRead; // The read progress so far
            public readonly ReadInputBlocksResultCallback Callback; // Callback to call when all operations are complete
            public readonly object CallbackState; // State to pass to the Callback delegate when all operations are complete

            public ReadInputBlocksState(CryptoStream owner, System.IO.Stream stream, int totalBlockSize, int totalRead, ReadInputBlocksResultCallback callback, object callbackState) {
                Owner = owner;
                _stream = stream;
                TotalBlockSize = totalBlockSize;
                TotalRead = totalRead;
                Callback = callback;
                CallbackState = callbackState;
            }

            /// <summary>
            /// This resumes ReadInputBlocks with the completed byte count. An EndRead failure is
            /// passed to the read context that started the read.
            /// </summary>
            public void StreamReadAsyncCallback(IAsyncResult result) {
                // Note: If a delegate with an operation fails due to some exception, the exception is not passed on
                // to the Callback delegate, but instead deep within the asynchronous execution stack ReadCompleteWorker
                // raises an except and will abort out of its thread. Hence we use a try-catch to absorb the exceptions
                // that occured in ReadCompleteWorker which we are not worried since we'll call Callback eventually at
                // the end of the call chain thus the AsyncResult is always completed.
                try {
                    ReadInputBlocksState state = (ReadInputBlocksState)result.AsyncState;

                    int byteCount = _stream.EndRead(result);

                    Owner.ReadInputBlocks(state.TotalBlockSize, state.TotalRead, byteCount, state.Callback, state.CallbackState);
                } catch (Exception ex) { // Exceptions are passed to the read context that started the read
                    EnsureDecryptedBufferSizeState ensureState = CallbackState as EnsureDecryptedBufferSizeState;
                    BeginReadNextChunkState chunkState = ensureState != null ? ensureState.CallbackState as BeginReadNextChunkState : null;
                    if (chunkState != null)
                        chunkState.ReadContext.SetResult(ex);
                }
            }
        }

        /// <summary>
        /// This callback type is used to execute code when EnsureDecryptedBufferSize has processed all asynchronous
        /// operations and has finished the entire operation.
        /// </summary>
        private delegate void EnsureDecryptedBufferSizeResultCallback(object state, bool result);

        /// <summary>
        /// Internal state object that helps passing state information from a call to EnsureDecryptedBufferSize
        /// to a EnsureDecryptedBufferSizeResultCallback method.
        /// </summary>
        private class EnsureDecryptedBufferSizeState {
            public readonly CryptoStream Owner; // The instance that is calling EnsureDecryptedBufferSize for
            public readonly int BufferSize; // The buffer size that should to be ensured
            public readonly EnsureDecryptedBufferSizeResultCallback Callback; // Callback to call when all operations are complete
            public readonly object CallbackState; // State to pass to the Callback delegate when all operations are complete

            public EnsureDecryptedBufferSizeState(CryptoStream owner, int bufferSize, EnsureDecryptedBufferSizeResultCallback callback, object callbackState) {
                Owner = owner;
                BufferSize = bufferSize;
                Callback = callback;
                CallbackState = callbackState;
            }


            /// <summary>
            /// This resumes EnsureDecryptedBufferSize with the number of encrypted bytes that
            /// ReadInputBlocks gathered.
            /// </summary>
            public void ReadInputBlocksAsyncCallback(object callbackState, int result) {
                // Note: If a delegate with an operation fails due to some exception, the exception is not passed on
                // to the Callback delegate, but instead deep within the asynchronous execution stack ReadCompleteWorker
                // raises an except and will abort out of its thread. Hence we use a try-catch to absorb the exceptions
                // that occured in ReadCompleteWorker which we are not worried since we can call Callback eventually (in EnsureDecryptedBufferSize)
                // at the end of the call chain thus the AsyncResult is always completed.
                try {
                    EnsureDecryptedBufferSizeState state = (EnsureDecryptedBufferSizeState)callbackState;
                    Owner.EnsureDecryptedBufferSize(state.BufferSize, result, state.Callback, state.CallbackState);
                } catch (Exception ex) {
                    BeginReadNextChunkState chunkState = CallbackState as BeginReadNextChunkState;
                    if (chunkState != null)
                        chunkState.ReadContext.SetResult(ex);
                }
            }
        }

        /// <summary>
        /// Ensures that we have a buffer of at least a given size
        /// </summary>
        /// <param name="bufferSize">Required buffer size</param>
        /// <returns>true if a buffer of at least bufferSize is available, false if not</returns>
        private bool EnsureDecryptedBufferSize(int bufferSize) {
            // NOTE: if changing this method, the (copied) code in here needs to be changed too:
            // - BeginEnsureDecryptedBufferSize

            return EnsureDecryptedBufferSize(bufferSize, null, null, null).Value;
        }

        /// <summary>
        /// Asynchronously ensures that we have a buffer of at least a given size
        /// </summary>
        /// <param name="bufferSize">Required buffer size</param>
        /// <param name="callback">Callback method</param>
        /// <param name="callbackState">App-defined object whose value the worker thread will pass to callback</param>
        private void BeginEnsureDecryptedBufferSize(int bufferSize, EnsureDecryptedBufferSizeResultCallback callback, object callbackState) {
            EnsureDecryptedBufferSize(bufferSize, null, callback, callbackState);
        }

        /// <summary>
        /// Implementation of a synchronous and asynchronous call to ensure the specified buffer size
        /// </summary>
        /// <param name="bufferSize">Buffer size to ensure</param>
        /// <param name="asyncResult">Async intermediate result</param>
        /// <param name="callback">Callback to use when the async operation has finished (i.e. it cannot be progressed anymore)</param>
        /// <param name="callbackState">App-defined state</param>
        /// <returns>Normal: returns true if the operation was completed and the requested buffer size ensured; returns false on end of stream.
        /// If asyncResult is not provided a non-null value is returned to indicate that the operation completed.
        /// Interpretation of the null value: The operation was not completed yet and will call callback at the time
        /// it completes it will call callback instead.</returns>
        private bool? EnsureDecryptedBufferSize(int bufferSize, int? asyncResult, EnsureDecryptedBufferSizeResultCallback callback, object callbackState) {
            // On success, the unread decrypted region has at least bufferSize bytes, counted from
            // _readDataBufferIndex. Decrypted bytes are appended at _readDataBufferLength.
            bool isAsync = callback != null;

            bool success = true; // will be set to false only if the end of the input stream was reached

            // A pending asyncResult forces one pass through the loop so the just-read bytes are
            // decrypted before the size is checked again.
            while (asyncResult.HasValue || _readDataBufferLength - _readDataBufferIndex < bufferSize) { // Note: asyncResult != null will always mean that bufferSize = current length
                int readCount = 0;

                if (!_eof.Value) { // If it is known that we are at the end of the input stream then don't even bother trying to read from the input stream again
                    // Determine how much encrypted data to fetch into a buffer in order to fill it:
                    int blockCount = GetReadBlockCount(bufferSize - (_readDataBufferLength - _readDataBufferIndex));

                    if (isAsync) {
                        if (asyncResult.HasValue) {
                            readCount = asyncResult.Value;
                            asyncResult = null;
                        } else {
                            EnsureDecryptedBufferSizeState state = new EnsureDecryptedBufferSizeState(this, bufferSize, callback, callbackState);
                            BeginReadInputBlocks(blockCount, new ReadInputBlocksResultCallback(state.ReadInputBlocksAsyncCallback), state);
                            return null;
                        }
                    } else {
                        readCount = ReadInputBlocks(blockCount);
                    }
                }

                // End of stream ends the loop with false. Later calls see _eof
                // and do not read again.
                if (readCount == 0) {
                    _eof.Value = true;
                    success = false;
                    break;
                }

                // Decrypt:
                int encryptedByteLength = _decryptor.TransformBlock(_decryptInput, 0,
                    readCount, _readDataBuffer, _readDataBufferLength);
                // The decryptor may hold back output, so the decrypted length can be less than
                // readCount. The loop continues until enough plaintext exists.
                _readDataBufferLength += encryptedByteLength;
            }

            if (isAsync) {
                callback(callbackState, success);
            }

            return success;
        }

        /// <summary>
        /// Internal state object that tracks a value that can only be set once and processed once.
        /// </summary>
        private struct ProcessingVariableState<T> {
            private bool _hasValue;
            private bool _valueSetProcessed;
            private T _value;

            public ProcessingVariableState(T value) {
                _value = value;
                _hasValue = true;
                _valueSetProcessed = false;
            }

            /// <summary>
            /// Determines if a value was set or not
            /// </summary>
            public bool HasValue { get { return _hasValue; } }

            /// <summary>
            /// Used to determine if the value set was already processed
            /// </summary>
            /// <returns>true if it was set and this is the first time this method is called</returns>
            public bool ProcessSet() {
                // Calling this before a value is set means a step was skipped in the async state
                // machine, so it fails loudly.
                if (!HasValue)
                    throw new System.InvalidOperationException();

                if (!_valueSetProcessed) {
                    _valueSetProcessed = true;
                    return true;
                }

                return false;
            }

            public T Value {
                get {
                    if (!HasValue)
                        throw new System.InvalidOperationException();
                    return _value;
                }
            }
        }

        /// <summary>
        /// Internal state object that helps passing state information from a call to ReadNextChunk
        /// to a the respective ReadInputBlocksResultCallback and EnsureDecryptedBufferSizeResultCallback delegates.
        /// </summary>
        private class BeginReadNextChunkState {
            public readonly CryptoStream Owner; // The owner of this instance
            public readonly ReadContext ReadContext; // Context of the asynchronous read operation

            /// <summary>
            /// Result of skipping the previous padding.
            /// Note: This is only used for asynchronous reading.
            /// </summary>
            public ProcessingVariableState<bool> SkipPaddingResult;

            /// <summary>
            /// Result of BeginEnsureDecryptedBufferSize(2); i.e. indicates that the size of the chunk can be determined
            /// </summary>
            public ProcessingVariableState<bool> BufferSizeReadResult;

            /// <summary>
            /// Result of BeginEnsureDecryptedBufferSize(ReadChunkDataSize + 2); i.e. indicates that the entire chunk was read
            /// </summary>
            public ProcessingVariableState<bool> ChunkSizeReadResult;

            /// <summary>
            /// Indicates the actual data size in the chunk that was read
            /// </summary>
            public int ReadChunkDataSize;

            public BeginReadNextChunkState(CryptoStream owner, ReadContext readContext) {
                Owner = owner;
                ReadContext = readContext;
            }

            public void SkipPaddingAsyncCallback(object state, bool result) {
                // Note: If a delegate with an operation fails due to some exception, the exception is not passed on
                // to the Callback delegate, but instead deep within the asynchronous execution stack ReadCompleteWorker
                // raises an except and will abort out of its thread. Hence we use a try-catch to absorb the exceptions
                // that occured in ReadCompleteWorker which we are not worried since we'll report exceptions (in BeginReadNextChunk)
                // and call ReadContext.SetResult at the end of the call chain (due to EOF there can be a result chain like
                // BeginReadNextChunk -> BeginEnsureDecryptedBufferSize(...) -> BeginReadNextChunk -> SkipPaddingAsyncCallback;
                // i.e. multiple recursions.
                try {
                    SkipPaddingResult = new ProcessingVariableState<bool>(result);

                    Owner.BeginReadNextChunk(this);
                } catch (Exception ex) {
                    ReadContext.SetResult(ex);
                }
            }

            public void BufferSizeReadAsyncCallback(object state, bool result) {
                // Note: If a delegate with an operation fails due to some exception, the exception is not passed on
                // to the Callback delegate, but instead deep within the asynchronous execution stack ReadCompleteWorker
                // raises an except and will abort out of its thread. Hence we use a try-catch to absorb the exceptions
                // that occured in ReadCompleteWorker which we are not worried since we'll report exceptions (in BeginReadNextChunk)
                // and call ReadContext.SetResult at the end of the call chain (due to EOF there can be a result chain like
                // BeginReadNextChunk -> BeginEnsureDecryptedBufferSize(...) -> BeginReadNextChunk -> SkipPaddingAsyncCallback;
                // i.e. multiple recursions.
                try {
                    BufferSizeReadResult = new ProcessingVariableState<bool>(result);

                    Owner.BeginReadNextChunk(this);
                } catch (Exception ex) {
                    ReadContext.SetResult(ex);
                }
            }

            public void ChunkSizeReadAsyncCallback(object state, bool result) {
                // Note: If a delegate with an operation fails due to some exception, the exception is not passed on
                // to the Callback delegate, but instead deep within the asynchronous execution stack ReadCompleteWorker
                // raises an except and will abort out of its thread. Hence we use a try-catch to absorb the exceptions
                // that occured in ReadCompleteWorker which we are not worried since we'll report exceptions (in BeginReadNextChunk)
                // and call ReadContext.SetResult at the end of the call chain (due to EOF there can be a result chain like
                // BeginReadNextChunk -> BeginEnsureDecryptedBufferSize(...) -> BeginReadNextChunk -> SkipPaddingAsyncCallback;
                // i.e. multiple recursions.
                try {
                    ChunkSizeReadResult = new ProcessingVariableState<bool>(result);

                    Owner.BeginReadNextChunk(this);
                } catch (Exception ex) {
                    ReadContext.SetResult(ex);
                }
            }
        }

        /// <summary>
        /// Reads the next chunk asynchronously.
        /// </summary>
        /// <param name="readContext">Context to store the results.</param>
        private void BeginReadNextChunk(ReadContext readContext) {
            BeginReadNextChunk(new BeginReadNextChunkState(this, readContext));
        }

        /// <summary>
        /// Used for asynchronous reading only: Reads the next chunk asynchronously allowing to store state information
        /// from the previous operation (call to BeginReadNextChunk...)
        /// </summary>
        /// <param name="state">State information from a previous call to BeginReadNextChunk.</param>
        private void BeginReadNextChunk(BeginReadNextChunkState state) {
            // This is the first entry for this chunk; later callback re-entries skip the reset and
            // the padding request.
            if (!state.SkipPaddingResult.HasValue) {
                _readDataBufferIndex = 0;
                _readDataBufferLength = 0;

                // Padding indicator was not yet determined
                // Skip the last chunk's padding if there is any:
                if (_lastReadPaddingLength > 0) {
                    BeginEnsureDecryptedBufferSize(_lastReadPaddingLength, state.SkipPaddingAsyncCallback, state);
                    return; // We will be called back by SkipPaddingAsyncCallback
                } else {
                    state.SkipPaddingResult = new ProcessingVariableState<bool>(true); // Skip 0 bytes padding
                }
            }

            // The padding length and buffer are reset only on the first pass after padding was
            // skipped, not on later re-entries.
            if (state.SkipPaddingResult.ProcessSet()) {
                if (state.SkipPaddingResult.Value) { // If skip padding succeeded: Reset
                    _lastReadPaddingLength = 0;
                    _readDataBufferLength = 0;
                }
            }

            if (state.SkipPaddingResult.Value) {
                if (!state.BufferSizeReadResult.HasValue) {
                    // Read the chunk's actual data length:
                    BeginEnsureDecryptedBufferSize(BufferByteCount, state.BufferSizeReadAsyncCallback, state);
                    return; // We will be called back by BufferSizeReadAsyncCallback
                }

                if (state.BufferSizeReadResult.ProcessSet()) {
                    if (state.BufferSizeReadResult.Value) { // If buffer size read succeeded: Determine chunk data length and padding size:
                        state.ReadChunkDataSize = BitConverter.ToUInt16(_readDataBuffer, 0);
                        // A length above DataBufferSize would not fit the read buffer, so the read
                        // is failed instead of overrunning it.
                        if (state.ReadChunkDataSize > DataBufferSize) {
                            _readDataBufferIndex = 0;
                            _readDataBufferLength = 0;
                            state.ReadContext.SetResult(new InvalidDataException("The chunk data length exceeds the maximum chunk size."));
                            return;
                        }
                        // Only paddingCount is needed here. It is the number of padding bytes
                        // still to decrypt and skip before the next chunk.
                        GetBufferChunkLength(state.ReadChunkDataSize, out _lastReadPaddingLength);
                    }
                }

                if (state.BufferSizeReadResult.Value) {
                    if (!state.ChunkSizeReadResult.HasValue) {
                        // Read the chunk data:
                        BeginEnsureDecryptedBufferSize(state.ReadChunkDataSize + BufferByteCount, state.ChunkSizeReadAsyncCallback, state);
                        return; // We will be called back by ChunkSizeReadAsyncCallback
                    }

                    if (state.ChunkSizeReadResult.ProcessSet()) {
                        if (state.ChunkSizeReadResult.Value) {
                            // Decryption can run past the chunk data into its padding. Padding
                            // already decrypted is subtracted so it is not skipped twice.
                            if (_readDataBufferLength > state.ReadChunkDataSize + BufferByteCount) {
                                // Skip the padding of this chunk next time
                                int decryptedPaddingLength = _readDataBufferLength - state.ReadChunkDataSize + BufferByteCount;
                                _lastReadPaddingLength -= decryptedPaddingLength;
                            }

                            // The readable window is narrowed to the data bytes only, excluding
                            // the header and any padding already decrypted.
                            _readDataBufferIndex = BufferByteCount;
                            _readDataBufferLength = state.ReadChunkDataSize + BufferByteCount;

                            // Go read from the decrypted chunk
                            ReadFromCurrentChunk(state.ReadContext);
                            return;
                        }
                    }
                }
            }

            // Every failed step falls through to here. An empty window makes ReadFromCurrentChunk
            // report 0 and set end of stream.
            _readDataBufferIndex = 0;
            _readDataBufferLength = 0;
            ReadFromCurrentChunk(state.ReadContext); // Go read from the decrypted chunk
        }

        /// <summary>
        /// Returns the total number of bytes read from the current chunk.
        /// </summary>
        /// <param name="readContext">Context containing the buffer, offset and count of the read operation.</param>
        private void ReadFromCurrentChunk(ReadContext readContext) {
            // Exceptions are delivered through the context, because the async caller has no stack
            // to catch them on.
            try {
                readContext.SetResult(ReadFromCurrentChunk(readContext.Buffer, readContext.Offset, readContext.Count));
            } catch (Exception ex) {
                readContext.SetResult(ex);
            }
        }

        /// <summary>
        /// Reads the next chunk and skips the padding of the previously read chunk.
        /// </summary>
        private void ReadNextChunk() {
            // This is the synchronous counterpart of BeginReadNextChunk; both must keep the same
            // order: skip padding, read the length, then read the data.
            _readDataBufferIndex = 0;
            _readDataBufferLength = 0;

            // Skip padding:
            if (_lastReadPaddingLength == 0 //If no padding was indicated then don't touch the underlying stream at all
                || EnsureDecryptedBufferSize(_lastReadPaddingLength)) {
                _lastReadPaddingLength = 0;
                // Decrypted padding is discarded by resetting the length, so the next header lands
                // at offset 0 where the ushort is read.
                _readDataBufferLength = 0; // clear out any padded data read

                // Read the chunk's actual data lenght:
                if (EnsureDecryptedBufferSize(BufferByteCount)) {
                    int readChunkDataSize = BitConverter.ToUInt16(_readDataBuffer, 0);
                    if (readChunkDataSize > DataBufferSize) {
                        _readDataBufferIndex = 0;
                        _readDataBufferLength = 0;
                        throw new InvalidDataException("The chunk data length exceeds the maximum chunk size.");
                    }
                    GetBufferChunkLength(readChunkDataSize, out _lastReadPaddingLength);

                    // Read the chunk's actual data:
                    if (EnsureDecryptedBufferSize(readChunkDataSize + BufferByteCount)) {
                        if (_readDataBufferLength > readChunkDataSize + BufferByteCount) {
                            // Skip the padding of this chunk next time
                            int decryptedPaddingLength = _readDataBufferLength - readChunkDataSize + BufferByteCount;
                            _lastReadPaddingLength -= decryptedPaddingLength;
                        }

                        _readDataBufferIndex = BufferByteCount;
                        _readDataBufferLength = readChunkDataSize + BufferByteCount;

                        // Done: Got decrypted current chunk data
                        return;
                    }
                }
            }

            _readDataBufferIndex = 0;
            _readDataBufferLength = 0;

            // Nothing could be decrypted: sorry eof
        }

        /// <summary>
        /// Allocates read buffers
        /// </summary>
        private void EnsureReadBuffer() {
            if (_readDataBuffer == null) { // Allocate the read buffers in this case
                _readDataBuffer = new byte[_maxDataBufferLength];
                // -1 forces the first Read to decode a chunk.
                _readDataBufferLength = -1;

                _decryptInput = new byte[_maxDataBufferLength];
            }
        }

        /// <summary>
        /// Asynchronous Begin-read as per general Stream class specifications
        /// </summary>
        /// <param name="readContext"></param>
        protected override void OnBeginRead(ReadContext readContext) {
            EnsureReadBuffer();

            if (_eof.Value) { // If no more data is available, don't even try to read any
                readContext.SetResult(0);
                return;
            }

            // A negative length means the previous chunk was used up, or none was read yet.
            if (_readDataBufferLength < 0) {
                BeginReadNextChunk(readContext);
            } else {
                ReadFromCurrentChunk(readContext);
            }
        }

        /// <summary>
        /// Synchronous Read as per general Stream class specifications
        /// </summary>
        /// <param name="buffer">See general Stream class specifications</param>
        /// <param name="offset">See general Stream class specifications</param>
        /// <param name="count">See general Stream class specifications</param>
        /// <returns>See general Stream class specifications</returns>
        public override int Read(byte[] buffer, int offset, int count) {
            EnsureReadBuffer();

            if (_eof.Value) // If no more data is available, don't even try to read any
                return 0;

            if (_readDataBufferLength < 0)
                ReadNextChunk();

            return ReadFromCurrentChunk(buffer, offset, count);
        }

        /// <summary>
        /// Returns data from the current decrypted chunk; if no data is available EOF was reached.
        /// </summary>
        /// <param name="buffer">Output buffer.</param>
        /// <param name="offset">Where to store data in output buffer.</param>
        /// <param name="count">Maximum number of bytes to read.</param>
        /// <returns></returns>
        private int ReadFromCurrentChunk(byte[] buffer, int offset, int count) {
            // If EOF was reached this will return 0
            int copyByteCount = count;
            if (_readDataBufferLength - _readDataBufferIndex < copyByteCount)
                copyByteCount = _readDataBufferLength - _readDataBufferIndex;

            // An empty window is treated as end of stream. This includes a zero-length terminator
            // chunk and a zero count requested by the caller.
            if (copyByteCount == 0) {
                _eof.Value = true;
                return 0;
            }

            System.Buffer.BlockCopy(_readDataBuffer, _readDataBufferIndex, buffer, offset, copyByteCount);
            _readDataBufferIndex += copyByteCount;

            // Once the chunk is drained, the length is set to -1 so the next read decodes the
            // following chunk.
            if (_readDataBufferIndex == _readDataBufferLength) {
                // More data to decrypt in the stream
                _readDataBufferLength = -1;
            }

            return copyByteCount;
        }

        public override bool CanRead {
            get {
                return _stream.CanRead;
            }
        }

        /// <summary>
        /// Chunk framing and the running cipher state allow only forward, sequential access.
        /// </summary>
        public override bool CanSeek {
            get {
                return false;
            }
        }

        public override bool CanWrite {
            get {
                return _stream.CanWrite;
            }
        }

        public override long Seek(long offset, System.IO.SeekOrigin origin) {
            throw new NotSupportedException();
        }

        public override void SetLength(long value) {
            throw new NotSupportedException();
        }

        public override long Length {
            get {
                throw new NotSupportedException();
            }
        }

        public override long Position {
            get {
                throw new NotSupportedException();
            }
            set {
                throw new NotSupportedException();
            }
        }
    }
}
