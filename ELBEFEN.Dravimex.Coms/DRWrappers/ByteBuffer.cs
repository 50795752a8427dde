/*
 * Write, WriteByte and SetData grow the array on demand, and the Position and Length setters keep
 * Position no greater than Length.
 */
using System;

namespace DRWrappers
{
    /// <summary>
    /// A growable byte buffer, like a MemoryStream whose backing array is Data. Moving Position
    /// past Length raises Length with it.
    /// </summary>
    internal class ByteBuffer
    {
        private byte[] _data;
        private int _position;
        private int _length;

        public ByteBuffer(int capacity)
        {
            // The 16-byte minimum means doubling always grows the array, even when the given
            // capacity is 0.
            _data = new byte[Math.Max(capacity, 16)];
        }

        public byte[] Data
        {
            get { return _data; }
        }

        public int Position
        {
            get { return _position; }
            set
            {
                EnsureCapacity(value);
                _position = value;
                if (_length < value)
                    _length = value;
            }
        }

        public int Length
        {
            get { return _length; }
            set
            {
                EnsureCapacity(value);
                _length = value;
                if (_position > value)
                    _position = value;
            }
        }

        /// <summary>
        /// Length is set first so that Position cannot end up past it, and both end equal to value.
        /// </summary>
        public void SetPositionAndLength(int value)
        {
            Length = value;
            Position = value;
        }

        public void WriteByte(byte value)
        {
            EnsureCapacity(_position + 1);
            _data[_position] = value;
            // The Position setter also raises Length when writing past the current end.
            Position = _position + 1;
        }

        public void Write(byte[] buffer, int offset, int count)
        {
            EnsureCapacity(_position + count);
            Buffer.BlockCopy(buffer, offset, _data, _position, count);
            Position = _position + count;
        }

        /// <summary>
        /// Copies data to the given offset without moving Position.
        /// </summary>
        public void SetData(int offset, byte[] data)
        {
            EnsureCapacity(offset + data.Length);
            Buffer.BlockCopy(data, 0, _data, offset, data.Length);
            // SetData can extend Length but never moves Position.
            if (_length < offset + data.Length)
                _length = offset + data.Length;
        }

        private void EnsureCapacity(int size)
        {
            if (size <= _data.Length)
                return;
            // Growth doubles or jumps to the needed size: with a 16-byte array, size 20 gives 32
            // and size 100 gives 100.
            byte[] newData = new byte[Math.Max(size, _data.Length * 2)];
            Buffer.BlockCopy(_data, 0, newData, 0, _data.Length);
            _data = newData;
        }
    }
}
