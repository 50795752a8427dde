namespace ELBEFEN.Dravimex.Coms.Transmission
{
    using ELBEFEN.Dravimex.Coms.Serialization;

    /// <summary>
    /// The result of a asynchronous ping.
    /// </summary>
    internal enum PingResult
    {
        /// <summary>
        /// The ping request was successful.
        /// </summary>
        Success,

        /// <summary>
        /// The ping request failed for some reason, perhaps routing is
        /// still in the process of being established.
        /// </summary>
        RetryLater,

        /// <summary>
        /// There appears to be no stream provider listening at the end
        /// point.
        /// </summary>
        NotImplemented,

        /// <summary>
        /// Once everything is in place, this error indicates that an unhandled
        /// problem was encountered.
        /// </summary>
        UnhandledProblem
    }

    internal static class PingResultEval
    {
        /// <summary>
        /// Only UnhandledProblem counts as failed. NotImplemented, RetryLater and Success return
        /// false.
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
