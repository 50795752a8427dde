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
        InfoOnlyPacket = 0x4,

        // The names the channels write and the provider reads by; each stands for one bit above,
        // so what a sender sets is what the receiver tests.
        IsLocal = LocalChannel,
        /// <summary>
        /// Set on packets sent on a channel the other side opened.
        /// </summary>
        IsRemote = RemoteChannel,
        /// <summary>
        /// Tells the receiver to look the id up among its own (local) channels.
        /// </summary>
        CloseFlag = RemoteChannel,
        PingChannel = Ping,
        IsException = Exception,
        ExceptionFlag = Exception,
        /// <summary>
        /// Set on a channel's first packet, which lets the receiver create the channel.
        /// </summary>
        HasStreamInfo = OpenChannel,
        Version = OpenChannel,
        IsFinished = Close,
        CloseAllFlag = Close,
        CloseChannelFlag = Close,
        IsInfo = InfoOnlyPacket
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
