/*
 * Base class for this module's logs: each log is named after the default configuration category of
 * its concrete type's ConfigObject attribute and is then loaded from configuration.
 */
using ELBEFEN.Dravimex.Logging;
using ELBEFEN.Dravimex.Config;
using System.IO;
using VALDEZO.GALLENEX.Scanning;

namespace VALDEZO.GALLENEX.Scanning.Logging
{
    /// <summary>
    /// Summary description for Log.
    /// </summary>
    [ConfigModule("Logging", SortOrder = 100)]
    [ConfigObject()]
    [FileSize("Max Size", Description = "Max file size for this specific log. This will override the system default.")]
    [Directory("Log Folder", Description = "Log folder for this specific log. This will override the system default.")]
    internal abstract class Log : ELBEFEN.Dravimex.Logging.Log
    {
        #region Constructors

        private static string GetLogName(ELBEFEN.Dravimex.Logging.Log log)
        {
            return ConfigObjectAttribute.GetDefaultConfigKeyCategory(log.GetType());
        }

        /// <summary>
        /// The name callback receives the log instance, so GetLogName reads the attribute of the
        /// concrete subclass rather than this abstract type. LoadConfig runs only after the base
        /// constructor has finished.
        /// </summary>
        public Log()
            : base(GetLogName)
        {
            ConfigManager.LoadConfig(this);
        }
        #endregion
    }
}
