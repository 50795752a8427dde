using System.IO;
using System.Net.Sockets;

namespace ELBEFEN.Dravimex.Coms.Net
{
    /// <summary>
    /// The plain stream over a connected socket; it owns the socket and closes it with itself.
    /// </summary>
    public class SocketStream : NetworkStream, ISocketStream
    {
        public SocketStream(Socket socket)
            : base(socket, true)
        {
        }

        Socket ISocketStream.Socket
        {
            get { return base.Socket; }
        }

        Stream ISocketStream.Stream
        {
            get { return this; }
        }
    }
}
