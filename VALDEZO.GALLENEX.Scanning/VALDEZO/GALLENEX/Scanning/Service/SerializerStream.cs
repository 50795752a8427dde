using System.IO;
using ELBEFEN.Dravimex.Coms.Serialization;

namespace VALDEZO.GALLENEX.Scanning.Service
{
    internal static class SerializerStream
    {
        /// <summary>
        /// Copies the stream from its current position into the writer as a sub-stream, which the
        /// reader gets back with OpenReadStream.
        /// </summary>
        public static void WriteStream(SerializationWriter writer, Stream stream)
        {
            using (Stream target = writer.OpenWriteStream())
            {
                stream.CopyTo(target);
            }
        }
    }
}
