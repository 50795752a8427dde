/*
 * Strategy choices for the deflate compressor, numbered zero to two.
 */
using ELBEFEN.Dravimex.Coms.Compression.Streams;

namespace ELBEFEN.Dravimex.Coms.Compression
{
	public enum DeflateStrategy
	{
		Default = 0,
		Filtered = 1,
		HuffmanOnly = 2
	}
}
