namespace ELBEFEN.Dravimex.Coms.Serialization
{
    /// <summary>
    /// Bit values for WriteBitArray/ReadBitArray, and the NotSet marker that WriteObject and
    /// WriteDataValue write as its own kind.
    /// </summary>
    internal static class SpecialValues
    {
        public const byte Byte1 = 1;
        public const byte Byte2 = 2;
        public const byte Byte4 = 4;
        public const byte Byte8 = 8;
        public const byte Byte16 = 16;
        public const byte Byte32 = 32;
        public const byte Byte64 = 64;
        public const byte Byte128 = 128;

        public static readonly object NotSet = new NotSetValue();

        private sealed class NotSetValue
        {
            public override string ToString()
            {
                return "NotSet";
            }
        }
    }
}
