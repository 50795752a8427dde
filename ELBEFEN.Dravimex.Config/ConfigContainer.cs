/*
 * Opens one .NET Configuration when constructed and serves appSettings lookups and saves through
 * it. The file comes from the APP_CONFIG_FILE AppDomain value when
 * ServerAssemblyLocator.UseExplicitConfigLocation is set. Otherwise it is web.config under ASP.NET
 * hosting, or else the executable's own config. Every source-configuration lookup and every save
 * goes to that single Configuration object.
 */
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Web;
using System.Web.Configuration;
using System.Web.Hosting;

namespace ELBEFEN.Dravimex.Config
{
    internal class ConfigContainer
    {
        internal Configuration Configuration;

        private Dictionary<string, Configuration> _sourceConfigs;

        internal ConfigContainer()
        {
            Configuration temp = null;
            // Explicit mode needs the APP_CONFIG_FILE AppDomain data to be set beforehand, since
            // its value is converted with ToString. The same path is mapped as both the exe file
            // and the local user file.
            if (ServerAssemblyLocator.UseExplicitConfigLocation)
            {
                ExeConfigurationFileMap configFile = new ExeConfigurationFileMap();
                configFile.ExeConfigFilename = AppDomain.CurrentDomain.GetData("APP_CONFIG_FILE").ToString();
                configFile.LocalUserConfigFilename = configFile.ExeConfigFilename;
                temp = ConfigurationManager.OpenMappedExeConfiguration(configFile, ConfigurationUserLevel.None);
            }
            else
            {
                // Under ASP.NET the application's web.config is opened; otherwise the executable's own
                // .exe.config is used.
                if (HostingEnvironment.IsHosted)
                    temp = WebConfigurationManager.OpenWebConfiguration("~");
                else
                    temp = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None);
            }
            this.Configuration = temp;

            this._sourceConfigs = new Dictionary<string, Configuration>(StringComparer.OrdinalIgnoreCase);
        }

        public KeyValueConfigurationElement GetConfigElement(ConfigKey key)
        {
            // Looks up by the key's combined text, so category "Mail" with key "Host" gives
            // "Mail.Host". The result is null when appSettings has no such entry.
            return Configuration.AppSettings.Settings[key.ToString()];
        }

        public Configuration GetSourceConfiguration(ConfigKey key)
        {
            KeyValueConfigurationElement elem = GetConfigElement(key);
            // A missing element falls back to the main file path. Either way, the string overload
            // returns the one loaded Configuration.
            if (elem == null)
                return GetSourceConfiguration(Configuration.FilePath);

            return GetSourceConfiguration(elem.ElementInformation.Source);
        }

        public Configuration GetSourceConfiguration(string source)
        {
            return Configuration;
        }

        public Configuration DefaultConfiguration
        {
            get
            {
                return Configuration;
            }
        }

        public string DefaultConfigurationSource
        {
            get
            {
                return Configuration.FilePath;
            }
        }

        public void SaveConfigurations()
        {
            // Hack but we only have one config.
            this.Configuration.Save(ConfigurationSaveMode.Modified, false);
        }
    }
}
