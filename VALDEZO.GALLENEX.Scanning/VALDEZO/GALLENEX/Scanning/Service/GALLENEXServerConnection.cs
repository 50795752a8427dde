using System;
using System.Configuration;
using System.Windows.Forms;
using ELBEFEN.Dravimex.Config;
using ELBEFEN.Dravimex.Coms;
using ELBEFEN.Dravimex.Coms.ObjectModel;
using ELBEFEN.Dravimex.Coms.Serialization;
using ELBEFEN.Dravimex.Coms.Serialization.BinarySerialization;
using ELBEFEN.Dravimex.Logging;
using VALDEZO.GALLENEX.Scanning.Common;
using VALDEZO.GALLENEX.Scanning.Common.Net;
using VALDEZO.GALLENEX.Scanning.Logging;
using VALDEZO.GALLENEX.Scanning.Objects;
using VALDEZO.GALLENEX.Scanning.Pdf;
using VALDEZO.GALLENEX.Scanning.Settings;

namespace VALDEZO.GALLENEX.Scanning.Service
{
    internal class GALLENEXServerConnection : ScanningGallenexHostConnection
    {
        static readonly int CloseConnectionTimeOut = Convert.ToInt32(TimeSpan.FromSeconds(15).TotalMilliseconds);

        public const string ConfigKeyName_GALLENEXServerUrl = "GALLENEX.Scanning.GALLENEXServer.Url";

        private static string GetRegistrationUrl(LoginInfo loginInfo)
        {
            if (loginInfo == null)
                return null;
            else
                return loginInfo.RegistrationUrl;
        }

        internal static string GetConnectionUrl(LoginInfo loginInfo)
        {
            return GetConnectionUrl(GetRegistrationUrl(loginInfo));
        }

        internal static string GetConnectionUrl(string explicitRegistrationUrl)
        {
            if (!string.IsNullOrEmpty(explicitRegistrationUrl))
                return explicitRegistrationUrl;
            if (ConfigurationManager.AppSettings[ConfigKeyName_GALLENEXServerUrl] != null)
                return ConfigurationManager.AppSettings[ConfigKeyName_GALLENEXServerUrl];
            return null;
        }

        /// <summary>
        /// Initializes a new instance of the GALLENEXServerConnection class using the configured server URL.
        /// </summary>
        public GALLENEXServerConnection(Guid agentInstanceId)
            : this(agentInstanceId, (string)null)
        {
        }

        /// <summary>
        /// Initializes a new instance of the GALLENEXServerConnection class using the specified <see cref="LoginInfo"/>
        /// instance to determine its registration URL.
        /// </summary>
        public GALLENEXServerConnection(Guid agentInstanceId, LoginInfo loginInfo)
            : this(agentInstanceId, GetRegistrationUrl(loginInfo))
        {
        }

        public GALLENEXServerConnection(Guid agentInstanceId, string registrationUrl)
            : base("GALLENEX Scan Extensions", agentInstanceId, GetConnectionUrl(registrationUrl).ToString())
        {
            AutoReconnect = false;
            AutoCheckConnection = true;

            Connect();
        }

        protected override bool DefaultCompressed
        {
            get
            {
                return true;
            }
        }

        /// <summary>
        /// Gets whether or not the registration URL of the specified <see cref="LoginInfo"/> is the same as this
        /// connection.
        /// </summary>
        public bool IsSameUrl(LoginInfo loginInfo)
        {
            return IsSameUrl(GetRegistrationUrl(loginInfo));
        }

        /// <summary>
        /// Gets whether or not the specified registration URL is the same as this connection.
        /// </summary>
        public bool IsSameUrl(string registrationUrl)
        {
            string url = GetConnectionUrl(registrationUrl);
            return url == RemoteHostUrl.ToString();
        }
    }
}
