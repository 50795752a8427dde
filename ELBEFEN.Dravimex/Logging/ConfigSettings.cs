using System;
using System.Configuration;
using System.IO;
using ELBEFEN.Dravimex.Config;

namespace ELBEFEN.Dravimex.Logging
{
    /// <summary>
    /// Static class provides app.config file settings capabilities for logging.
    /// </summary>
    public static class ConfigSettings
    {
        #region Public Constants

        /// <summary>
        /// Default configuration log prefix.  Any logging configuration using 
        /// this prefix will be used as default parameters for logs that use the 
        /// same setting.  If an option is not specified for a given log, then 
        /// the default version will be used instead.
        /// </summary>
        public const string DefaultLogPrefix = "(Log Defaults)";

        /// <summary>
        /// Setting name appended to an application log prefix that is the 
        /// folder for storing that logs log files.  If the path begins with 
        /// a period, then the path is relative from the application executable.
        /// </summary>
        public const string LogFolderSetting = "Log Folder";

        /// <summary>
        /// Setting name appended to an application log prefix that is a space-
        /// separated depth/size specification.  The depth is optional.
        /// </summary>
        public const string MaxSizeSetting = "Max Size";

        /// <summary>
        /// Value to specify for a logging config value that says to use the 
        /// application .\Logs subfolder for storing log files.
        /// </summary>
        public const string DefaultLogFolderConfigValue = ".\\Logs";

        /// <summary>
        /// Value to specify for a logging config value that says to use the 
        /// maximum size of 5 MB for a given log file.
        /// </summary>
        public const string DefaultMaxSizeConfigValue = "5 MB";

        #endregion

        #region Public Static Properties

        /// <summary>
        /// Full path to the default log folder for logging.
        /// </summary>
        public static string DefaultLogFolder
        {
            // This resolves Log.DefaultLogFolder the same way as a configured folder, so a value
            // starting with "." is taken from the application base directory.
            get
            {
                return GetFullFolderName(Log.DefaultLogFolder);
            }
        }

        #endregion

        #region Public Static Methods

        /// <summary>
        /// Reads the 'Log Folder' configuration setting for the file-buffered registration.
        /// This setting is expected to be in the format of:
        /// {LogType}.Log Folder
        /// where {LogType} is the friendly name of the log type specified in your configuration.
        /// If the setting specified starts with a "." then it is relative to the
        /// application executable.
        /// If it is not specified then the default folder of the application's .\Logs directory is returned.
        /// </summary>
        public static string ReadLogFolder(string configLogName)
        {
            return ReadLogFolder(configLogName, Log.DefaultLogFolder);
        }

        #endregion

        #region Internal Static Methods

        /// <summary>
        /// Only values that begin with "." are combined with AppDomain.CurrentDomain.BaseDirectory
        /// and normalized, so ".\Logs" becomes a full path under the base directory. Any other
        /// value, including a relative path without a leading dot, is returned unchanged.
        /// folderName must not be null.
        /// </summary>
        internal static string GetFullFolderName(string folderName)
        {
            if (folderName.StartsWith("."))
            {
                return Path.GetFullPath(
                    Path.Combine(AppDomain.CurrentDomain.BaseDirectory, folderName));
            }
            return folderName;
        }

        /// <summary>
        /// Reads the 'Log Folder' configuration setting for the file-buffered registration.
        /// This setting is expected to be in the format of:
        /// {LogType}.Log Folder
        /// where {LogType} is the friendly name of the log type specified in your configuration.
        /// If the setting specified starts with a "." then it is relative to the
        /// application executable.
        /// If it is not specified then the default folder of the application's .\Logs directory is returned.
        /// </summary>
        internal static string ReadLogFolder(string configLogName, string defaultValue)
        {
            // get log folder name from config file
            string folderName = ConfigurationManager.AppSettings[configLogName + "." + ConfigSettings.LogFolderSetting];

            // validate that we got a log folder name or use default
            if (String.IsNullOrEmpty(folderName))
            {
                // An empty setting is treated as missing, so the default applies.
                folderName = defaultValue;
            }

            return GetFullFolderName(folderName);
        }

        /// <summary>
        /// Reads the 'Max Size' configuration setting for the log.  This
        /// setting is expected to be in the format of:
        /// {LogType}.Max Size
        /// where {LogType} is the friendly name of the log type specified in your configuration.
        /// </summary>
        internal static long ReadLogMaxSize(string configLogName, long defaultValue)
        {
            // The long default is turned into plain digits, which the size parser reads as bytes,
            // so both overloads go through the same parsing.
            return ReadLogMaxSize(configLogName, defaultValue.ToString());
        }

        /// <summary>
        /// Reads the 'Max Size' configuration setting for the log.  This
        /// setting is expected to be in the format of:
        /// {LogType}.Max Size
        /// where {LogType} is the friendly name of the log type specified in your configuration.
        /// </summary>
        internal static long ReadLogMaxSize(string configLogName, string defaultValue)
        {
            // get max log size from config file
            string maxSize = ConfigurationManager.AppSettings[configLogName + "." + ConfigSettings.MaxSizeSetting];
            // An empty or missing setting uses the default string, which is parsed with unit rules
            // too, for example "5 MB".
            if (String.IsNullOrEmpty(maxSize))
            {
                maxSize = defaultValue;
            }

            // A bad unit or a value without leading digits throws here, at read time, instead of
            // falling back to the default.
            return ConfigFileSizeParser.ParseSize(maxSize);
        }

        #endregion
    }
}
