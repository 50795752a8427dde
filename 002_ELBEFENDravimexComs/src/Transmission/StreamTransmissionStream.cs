using System;
using System.IO;
using ELBEFEN.Dravimex.Coms.Net;

namespace ELBEFEN.Dravimex.Coms.Transmission
{
    /// <summary>
    /// Bit flags packed into one byte. 0x08 is not assigned.
    /// </summary>
    [Flags]
    enum ChannelFlags : byte
    {
        None = 0x0,
        LocalChannel = 0x01,
        RemoteChannel = 0x02,
        Ping = 0x10,
        Exception = 0x20,
        OpenChannel = 0x40,
        Close = 0x80,
        /// <summary>
        /// Sits at 0x04, between the direction bits and Ping.
        /// </summary>
        InfoOnlyPacket = 0x4
    }

    public interface IStreamReadableException
    {
        void SetExceptionInfo(string message);
    }

    /// <summary>
    /// Success is 0, the default value. Every other member names a failure, a retry or an
    /// unsupported ping.
    /// </summary>
    public enum PingResult
    {
        Success = 0,
        TimeOut = 1,
        IOException = 2,
        TransmissionError = 3,
        UnknownError = 4,
        RetryLater = 5,
        NotImplemented = 6
    }
}
