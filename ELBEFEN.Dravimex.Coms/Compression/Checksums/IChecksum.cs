/*
 * Running checksum contract: feed data through Update, read the total from Value, clear it with
 * Reset.
 */
namespace ELBEFEN.Dravimex.Coms.Compression.Checksums
{
	interface IChecksum
	{
		long Value { get; }
		void Reset();
		void Update(int value);
        void Update(byte[] buffer);
		void Update(byte[] buffer, int offset, int count);
	}
}
