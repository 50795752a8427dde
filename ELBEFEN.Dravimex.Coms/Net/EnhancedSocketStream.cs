/*
 * Stream over a connected Socket that serves reads asynchronously through the AsyncHelperStream
 * ReadContext path and sends writes straight to Socket.Send. Each receive fills one
 * SocketAsyncEventArgs buffer, and its bytes are handed out across as many reads as needed.
 * OnBeginRead either copies leftover bytes with PerformRead or calls BeginReceiving. A receive
 * finishes either inline or through the ICompletedListener callback, and both paths run
 * ReceiveAsyncCompleted and then PerformRead. The receive cursor, the pending count and the
 * end-of-file flag are shared by these methods, and the pending ReadContext sits in the args'
 * UserToken, so reads are expected one at a time.
 */
using System;
using System.IO;
using System.Net.Sockets;

namespace ELBEFEN.Dravimex.Coms.Net
{
    /// <summary>
    /// Represents socket stream with no buffer
    /// </summary>
    public class EnhancedSocketStream : AsyncHelperStream, ISocketStream, EnhancedSocketAsyncEventArgs.ICompletedListener
    {
        /// <summary>
        /// Socket.
        /// </summary>
        private Socket _socket;
        /// <summary>
        /// Receive args whose Buffer, Offset and BytesTransferred hold the latest received bytes;
        /// either created here or taken from a pool.
        /// </summary>
        private EnhancedSocketAsyncEventArgs _receiveAsyncArgs;
        private object _poolContext;
        /// <summary>
        /// True only for the socket-taking constructor. OnDispose uses it to choose between closing
        /// the socket and disposing the args, or returning the args to their pool.
        /// </summary>
        private bool _isOwnerOfReceiveAsyncArgs;

        /// <summary>
        /// Bytes waiting to be read.
        /// </summary>
        private int _bytesWaitingToRead;

        /// <summary>
        /// Position of the next unread byte in the receive buffer, relative to
        /// _receiveAsyncArgs.Offset.
        /// </summary>
        private int _bufferReadOffset;
        /// <summary>
        /// End of file flag.
        /// </summary>
        private TSBool _eof;

        #region Constructors

        public EnhancedSocketStream(Socket socket)
        {
            _socket = socket;
            _isOwnerOfReceiveAsyncArgs = true;

            _receiveAsyncArgs = new EnhancedSocketAsyncEventArgs();
            _receiveAsyncArgs.Listener = this;
        }

        /// <summary>
        /// Pooled variant: the socket and the pool context come from the args, and on dispose the
        /// args are handed back with that context instead of being disposed.
        /// </summary>
        internal EnhancedSocketStream(EnhancedSocketAsyncEventArgs receiveAsyncArgs)
        {
            _receiveAsyncArgs = receiveAsyncArgs;
            _socket = _receiveAsyncArgs.CurrentSocket;
            _poolContext = _receiveAsyncArgs.PoolContext;
            _receiveAsyncArgs.Listener = this;
        }

        #endregion

        #region Internals

        /// <summary>
        /// On dispose.
        /// </summary>
        protected override void OnDispose()
        {
            base.OnDispose();

            // End of file is set first, so reads started after disposal complete with 0 bytes.
            _eof.Value = true;

            if (_isOwnerOfReceiveAsyncArgs) {
                try {
                    try {
                        // A failed graceful disconnect is ignored, so Close and the disposal of
                        // the args still run.
                        _socket.Disconnect(false);
                    } catch {}
                    _socket.Close();
                } catch {} finally {
                    _receiveAsyncArgs.Dispose();
                }
            } else {
                _receiveAsyncArgs.ReturnToPool(_poolContext);
            }
        }

        /// <summary>
        /// Gets Socket.
        /// </summary>
        public Socket Socket {
            get { return _socket; }
        }

        #endregion

        System.IO.Stream ISocketStream.Stream {
            get { return this; }
        }

        private void BeginReceiving(ReadContext readContext)
        {
            // A new receive writes into the args buffer from its start, so the read cursor and the
            // pending count restart at zero.
            _bufferReadOffset = 0;
            _bytesWaitingToRead = 0;

            if (_eof.Value || Disposed) {
                readContext.SetResult(0);
                return;
            }

            try
            {
                _receiveAsyncArgs.UserToken = readContext;
                // ReceiveAsync returns false when it completed synchronously. The completed
                // callback is then not raised, so the completion is handled inline here.
                if (!_socket.ReceiveAsync(_receiveAsyncArgs))
                {
                    ReceiveAsyncCompleted(_receiveAsyncArgs);
                }
            }
            catch (Exception ex)
            {
                // The receive never started, so the token is cleared and the stream is marked at
                // end of file before the error is passed to the reader.
                _receiveAsyncArgs.UserToken = null;
                _eof.Value = true;
                readContext.SetResult(ex);
            }
        }

        #region EnhancedSocketAsyncEventArgs.ICompletedListener Members

        void EnhancedSocketAsyncEventArgs.ICompletedListener.Close(EnhancedSocketAsyncEventArgs e)
        {
            Close();
        }

        void EnhancedSocketAsyncEventArgs.ICompletedListener.AsyncCompleted(EnhancedSocketAsyncEventArgs e)
        {
            ReceiveAsyncCompleted(e);
        }

        #endregion

        private void ReceiveAsyncCompleted(EnhancedSocketAsyncEventArgs e)
        {
            if (e.SocketError == SocketError.Success)
            {
                // Zero bytes on success means the peer shut down; PerformRead turns that into end
                // of file.
                _bytesWaitingToRead = e.BytesTransferred;
            }
            else
            {
                _bytesWaitingToRead = 0;
                _eof.Value = true;
            }

            var readContext = (ReadContext) e.UserToken;
            e.UserToken = null; // Avoid memory leaks

            try
            {
                readContext.SetResult(PerformRead(readContext.Buffer, readContext.Offset, readContext.Count));
            } catch (Exception ex) {
                readContext.SetResult(ex);
            }
        }

        protected override void OnBeginRead(ReadContext readContext)
        {
            // Leftover bytes from the previous receive are served without touching the socket.
            // Once at end of file, every read returns 0 at once.
            if (_bytesWaitingToRead > 0 || _eof.Value)
            {
                readContext.SetResult(PerformRead(readContext.Buffer, readContext.Offset, readContext.Count));
            }
            else
            {
                BeginReceiving(readContext);
            }
        }

        /// <summary>
        /// Copies up to count bytes of the pending receive data. Example: a 100-byte receive read
        /// with count 60 copies bytes 0 to 59 and leaves 40 waiting at offset 60. The next read of
        /// 60 copies those 40, and the read after that starts a new receive.
        /// </summary>
        private int PerformRead(byte[] buffer, int offset, int count)
        {
            if (_eof.Value)
            {
                return 0;
            }

            if (_bytesWaitingToRead == 0)
            {
                _eof.Value = true;
                return 0;
            }

            int bytesEvaluated = count;
            if (bytesEvaluated > _bytesWaitingToRead) {
                bytesEvaluated = _bytesWaitingToRead;
            }

            Buffer.BlockCopy(
                _receiveAsyncArgs.Buffer,
                _receiveAsyncArgs.Offset + _bufferReadOffset,
                buffer,
                offset,
                bytesEvaluated);

            _bytesWaitingToRead -= bytesEvaluated;
            _bufferReadOffset += bytesEvaluated;

            return bytesEvaluated;
        }

        public override void Write(byte[] buffer, int offset, int count)
        {
            // Send blocks until it returns. If the socket reports fewer bytes sent than requested,
            // the stream is closed instead of sending the rest.
            if (count != _socket.Send(buffer, offset, count, SocketFlags.None))
            {
                Close();
            }
        }

        #region Stream implementation

        public override bool CanRead {
            // Reading and writing are reported possible whenever a socket is held, whether or not
            // it is still connected.
            get { return _socket != null; }
        }

        public override bool CanSeek {
            get { return false; }
        }

        public override bool CanTimeout {
            get { return false; }
        }

        public override bool CanWrite {
            get { return _socket != null; }
        }

        /// <summary>
        /// There is nothing to flush, because Write hands bytes directly to the socket.
        /// </summary>
        public override void Flush()
        {
            
        }

        /// <summary>
        /// A network stream has no length or position, so these members, Seek and SetLength all
        /// throw NotSupportedException.
        /// </summary>
        public override long Length {
            get { throw new NotSupportedException(); }
        }

        public override long Position {
            get {
                throw new NotSupportedException();
            }
            set {
                throw new NotSupportedException();
            }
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
