/*
 * Lets a stream report whether it supports peeking and has data waiting.
 */
namespace ELBEFEN.Dravimex.Coms.Compression.Streams
{
	public interface IStreamPeek 
	{
        bool CanPeek { get; }
		bool DataAvailable { get; }
	}
}
