namespace ELBEFEN.Dravimex.Logging
{
    /// <summary>
    /// Names one log on disk: its name and the path of its current log file. Rolled files sit
    /// beside it (see Log.GetRelatedLogFiles).
    /// </summary>
    public class LogInfo
    {
        private readonly string _logName;
        private readonly string _logFilePath;

        public LogInfo( string logName, string logFilePath )
        {
            _logName = logName;
            _logFilePath = logFilePath;
        }

        /// <summary>
        /// Returns the configured name of the log.
        /// </summary>
        public string LogName
        {
            get { return _logName; }
        }

        /// <summary>
        /// Returns the full path to the log's current log file.
        /// </summary>
        public string LogFilePath
        {
            get { return _logFilePath; }
        }
    }
}
