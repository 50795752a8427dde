namespace ELBEFEN.Dravimex.DataObjects {
    using System;
    using System.Text;

    public struct UID : IComparable, IComparable<UID>, IEquatable<UID>
    {
        #region Variables

        /// <summary>
        /// The hex form is 2 characters per byte, so 16 bytes give 32 characters.
        /// </summary>
        public const int IDSize = 16;
        const int HexStringSize = 32;

        /// <summary>
        /// A null array is the Empty value. A default-constructed UID is therefore Empty.
        /// </summary>
        byte[] _id;

        #endregion

        #region Constructor(s)

        public static UID New()
        {
            return new UID(GetNewID());
        }

        public static UID Create(byte[] value)
        {
            // A null or empty input maps to Empty rather than throwing; any other wrong length
            // throws.
            if (value == null || value.Length == 0)
                return Empty;
            if (value.Length != IDSize)
                throw new ArgumentOutOfRangeException();

            // The array is stored by reference, so a caller who changes it afterwards changes this
            // UID.
            return new UID(value);
        }

        public static UID Create(Guid guid)
        {
            return UID.Create(guid.ToByteArray());
        }

        /// <summary>
        /// Converts a string to an equivalent UID struct.
        /// The string may be either hex (see HexStringSize constant) or in
        /// Guid-format.
        /// </summary>
        /// <param name="value">String to convert.</param>
        /// <returns>Equivalent UID value.</returns>
        public static UID Parse(string value) {
            UID result;
            Exception exception = null;
            // Parse returns Empty only when TryParse failed without an exception, which happens
            // for null or empty input.
            if (TryParse(value, out result, ref exception))
                return result;

            if (exception != null)
                throw exception;

            return Empty;
        }

        /// <summary>
        /// Converts a string to an equivalent UID struct.
        /// The string may be either hex (see HexStringSize constant) or in
        /// Guid-format.
        /// </summary>
        /// <param name="value">String to convert.</param>
        /// <param name="result">UID result.</param>
        public static bool TryParse(string value, out UID result) {
            Exception exception = null;
            return TryParse(value, out result, ref exception);
        }

        /// <summary>
        /// Converts a string to an equivalent UID struct.
        /// The string may be either hex (see HexStringSize constant) or in
        /// Guid-format.
        /// </summary>
        /// <param name="value">String to convert.</param>
        /// <param name="result">UID result.</param>
        /// <param name="resultEx">Exception that would have been thrown otherwise.</param>
        public static bool TryParse(string value, out UID result, ref Exception resultEx) {
            result = Empty;

            try {
                // A null or empty string yields false with Empty and no exception.
                if (string.IsNullOrEmpty(value))
                    return false;

                // Exactly 32 characters are read as raw hex, byte by byte in order. Any other
                // length goes to the Guid constructor.
                if (value.Length == HexStringSize) {
                    // Parse the hex string:
                    int i = 0;
                    int j = 0;
                    byte[] id = new byte[IDSize];
                    while (i + 1 < value.Length) {
                        int val = Convert.ToInt32(value.Substring(i, 2), 16);
                        id[j] = Convert.ToByte(val);

                        i += 2;
                        j++;
                    }
                    result = UID.Create(id);
                } else {
                    // Parse the Guid string:
                    result = UID.Create(new Guid(value));
                }

                return true;
            } catch (Exception ex) {
                resultEx = ex;
            }

            return false;
        }

        #endregion

        #region Operators

        public static bool operator ==(UID id1, UID id2)
        {
            // Two Empty values are equal, and Empty never equals a non-empty UID.
            if (id1.IsEmpty && id2.IsEmpty)
                return true;
            if (id1.IsEmpty || id2.IsEmpty)
                return false;

            for (int i = 0; i < IDSize; i++)
            {
                if (id1._id[i] != id2._id[i])
                    return false;
            }

            return true;
        }

        public static bool operator !=(UID id1, UID id2)
        {
            if (id1.IsEmpty && id2.IsEmpty)
                return false;
            if (id1.IsEmpty || id2.IsEmpty)
                return true;

            for (int i = 0; i < IDSize; i++)
            {
                if (id1._id[i] != id2._id[i])
                    return true;
            }

            return false;
        }

        public static explicit operator UID(Guid guid) {
            return Create(guid);
        }
        public static explicit operator Guid(UID uid) {
            return uid.ToGuid();
        }

        #endregion

        #region Private Methods

        /// <summary>
        /// The tick bytes are placed last and reversed to big-endian, so byte-wise comparison
        /// orders UIDs created at different times by creation time. Only the low 6 bytes of the
        /// tick count are kept.
        /// </summary>
        static byte[] GetNewID()
        {
            byte[] id = new byte[IDSize];

            // Id size is 128 bits = 16 Bytes
            //   First 80 bits (10 bytes) are taken from a new random Guid, then
            //   remaining 48 bits (6 bytes) are the low bytes of the current UTC tick count.

            // Implementation: Create a GUID, then take now, convert it into bytes and put that into the UID.

            Guid guid = Guid.NewGuid();
            DateTime dt = DateTime.UtcNow;

            Buffer.BlockCopy(guid.ToByteArray(), 0, id, 0, 10);
            // BitConverter byte order is little-endian on the usual platforms, so bytes 0 to 5 of
            // the result are the low 6 bytes of the tick count.
            Buffer.BlockCopy(BitConverter.GetBytes(dt.Ticks), 0, id, 10, 6);
            // note here that BitConverter.GetBytes uses a count of 6, but i had to use an index of 10 because GetBytes returns 8 elment byte[]

            Array.Reverse(id, 10, 6); // make sure that the earlier dates (smaller numbers) compare smaller than the later (long) ones.

            return id;
        }

        UID(byte[] id)
        {
            _id = id;
        }

        #endregion

        #region Interfaces

        #region IComparable Members

        int IComparable.CompareTo(object obj)
        {
            if (obj is UID)
                return this.CompareTo((UID)obj);

            // Any non-UID sorts before this value.
            return 1;
        }
        int CompareTo(UID otherId) {
            // Empty sorts first, and two Empty values compare equal.
            if (this.IsEmpty)
                return otherId.IsEmpty ? 0 : -1;
            if (otherId.IsEmpty)
                return +1;

            int result;
            // The comparison is unsigned and byte by byte from index 0, so the random Guid bytes
            // decide the order before the time bytes do.
            for (int i = 0; i < IDSize; i++) {
                result = _id[i].CompareTo(otherId._id[i]);
                if (result != 0)
                    return result;
            }

            return 0;
        }
        #endregion

        #endregion

        #region Public Methods

        public Guid ToGuid() {
            if (this.IsEmpty)
                return Guid.Empty;

            // The Guid constructor reads bytes in its own field order, so ToString output does not
            // match the raw byte order.
            return new Guid(_id);
        }

        #endregion

        #region Object Overrides

        public override bool Equals(object obj)
        {
            return obj is UID ? this == (UID)obj : false;
        }

        public override int GetHashCode()
        {
            if (this.IsEmpty)
                return 0;

            // The hash uses only the first 4 bytes, which come from the random Guid part.
            return BitConverter.ToInt32(_id, 0) & 0x7FFFFFFF;
        }

        public static readonly UID Empty = new UID();

        public bool IsEmpty {
            get {
                return (_id == null);
            }
        }

        public override string ToString() {
            return ToGuid().ToString("B");
        }

        #endregion

        #region Properties

        public byte[] RawValue
        {
            get {
                if (this.IsEmpty)
                    return new byte[0];

                // The internal array is returned as is, not a copy.
                return _id;
            }
        }

        #endregion

        int IComparable<UID>.CompareTo(UID other) {
            return CompareTo(other);
        }

        bool IEquatable<UID>.Equals(UID other) {
            return this == other;
        }
    }
}
