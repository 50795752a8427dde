using System;
using System.IO;

namespace ELBEFEN.Dravimex.Coms.Net.Relay
{
	/// <summary>
	/// Represents a relay that is attached to a stream.
	/// </summary>
	public class StreamRelayPoint : RelayPoint
	{
		#region Constructor

		/// <summary>
		/// Initializes this instance using the supplied stream for communications.
		/// </summary>
		/// <param name="stream">The stream to use for communication.</param>
		public StreamRelayPoint(Stream stream)
		{
			_stream = stream;
		}

		#endregion

		#region Receipt implementation

		/// <summary>
		/// Called when the base class calls Start
		/// </summary>
		protected internal override void BeginReceiving()
		{
			// One buffer serves every read; it is passed to OnDataReceived before the next read is
			// started.
			_buffer = new byte[BufferSize];
			_stream.BeginRead(_buffer, 0, BufferSize, new AsyncCallback(BeginReceiveCallback), null);
		}

		private void BeginReceiveCallback(IAsyncResult result)
		{
			try
			{
				int bytesRead = _stream.EndRead(result);
				// A zero-byte read marks end of stream, which closes the point.
				if (bytesRead > 0)
				{
					OnDataReceived(_buffer, 0, bytesRead);
					if (IsActive)
					{
						_stream.BeginRead(_buffer, 0, BufferSize, new AsyncCallback(BeginReceiveCallback), null);
					}
				}
				else
				{
					Close();
				}
			}
			catch
			{
				Close();
			}
		}

		#endregion

		#region Transmission implementation

		/// <summary>
		/// Called when the base class wants to write data.
		/// </summary>
		/// <param name="buffer">Buffer with data to write.</param>
		/// <param name="offset">Offset at which to start the transmission process.</param>
		/// <param name="length">Amount of data, in bytes, to transmit.</param>
		protected override void OnSendData(byte[] buffer, int offset, int length)
		{
			_stream.Write(buffer, offset, length);
			// Flushed on every send so relayed data is not held back in the stream's buffer.
			_stream.Flush();
		}

		#endregion

		#region Disposal

		/// <summary>
		/// See base class
		/// </summary>
		protected override void Dispose(bool disposing)
		{
			try
			{
				// The stream is closed only on explicit disposal, not when called with disposing
				// false.
				if (disposing)
				{
					_stream.Close();
				}
			}
			finally
			{
				base.Dispose(disposing);
			}
		}

		#endregion

		#region Data members

		private const int BufferSize = 16384;
		private Stream _stream;
		private byte[] _buffer;

		#endregion
	}
}
