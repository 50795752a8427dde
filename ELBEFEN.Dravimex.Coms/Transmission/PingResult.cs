namespace ELBEFEN.Dravimex.Coms.Transmission
{
    using ELBEFEN.Dravimex.Coms.Serialization;

    internal static class PingResultEval
    {
        /// <summary>
        /// TimeOut, IOException, TransmissionError and UnknownError count as failed.
        /// NotImplemented, RetryLater and Success return false.
        /// </summary>
        public static bool IsFailedPing(PingResult pingResult)
        {
            switch (pingResult)
            {
                case PingResult.Success:
                case PingResult.RetryLater:
                    return false;
                default:
                    // NotImplemented is excluded here, so no listener at the end point does not
                    // count as a failed ping.
                    return (pingResult != PingResult.NotImplemented);
            }
        }
    }
}
