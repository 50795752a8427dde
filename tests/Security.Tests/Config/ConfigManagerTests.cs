/*
 * Checks that fields of a class marked with config attributes are loaded from and saved to an
 * application's appSettings. Each test writes a fresh temporary config file whose keys are the
 * object name, a dot and the property name, then runs a Runner inside a new application domain
 * whose configuration file is that file, so ConfigManager reads it the way an executable reads its
 * own config. Load returns all fields joined with "|" for a single string comparison; EditAndSave
 * edits one property through the module's property descriptor, reports whether a change was seen,
 * and saves. The parser test calls the size and time-span parsers directly.
 */
using System;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Text;
using ELBEFEN.Dravimex.Config;
using ELBEFEN.Dravimex.Config.ComponentModel;
using Xunit;

[assembly: ConfigurationAssembly]

namespace Security.Tests.Config
{
    /// <summary>
    /// EditAndSave finds the module by the name "Test Module"; "Test Settings" is the prefix of
    /// every key in the test files.
    /// </summary>
    [ConfigModule("Test Module")]
    [ConfigObject("Test Settings")]
    public class TestSettings
    {
        [ConfigProperty("Name", DefaultValue = "none")]
        public string Name;
        /// <summary>
        /// The key for Count is absent from the test file, so the loaded value is this default, 7.
        /// </summary>
        [ConfigProperty("Count", DefaultValue = 7)]
        public int Count;
        /// <summary>
        /// "5 MB" in the file loads as 5 × 1024 × 1024 = 5242880 bytes.
        /// </summary>
        [FileSize("Max Size", DefaultValue = "1 KB")]
        public long MaxSize;
        [Directory("Folder")]
        public string Folder;
        /// <summary>
        /// "2 sec" in the file loads as a span whose TotalSeconds is 2.
        /// </summary>
        [TimeSpanConfig("Wait")]
        public TimeSpan Wait;
        /// <summary>
        /// The file holds the value as Base64 of its UTF-8 bytes; the field receives the decoded
        /// text.
        /// </summary>
        [Password("Secret")]
        public string Secret;
    }

    public class ConfigManagerTests
    {
        // Runs the body in a domain of its own whose .config is the given file, as an exe's would be.
        public class Runner : MarshalByRefObject
        {
            /// <summary>
            /// Runs inside the test's own domain, so ConfigManager sees that domain's config file
            /// and not the test runner's.
            /// </summary>
            public string Load()
            {
                TestSettings s = new TestSettings();
                ConfigManager.LoadConfig(s);
                // Order here fixes the order of the expected string: Name, Count, MaxSize, Folder,
                // seconds of Wait, Secret.
                return string.Join("|", s.Name, s.Count, s.MaxSize, s.Folder, s.Wait.TotalSeconds, s.Secret);
            }

            public bool EditAndSave(string propertyName, object value)
            {
                ConfigModule[] modules = ConfigManager.ResolveConfigurationModules(
                    ConfigurationSupportLevel.Declared, new[] { typeof(TestSettings).Assembly });
                ConfigModule module = modules.Single(m => m.Name == "Test Module");
                // Fails if the modules already report changes, since then the returned flag would
                // not show that the edit caused one.
                if (ConfigManager.HasChanges(modules))
                    throw new InvalidOperationException("changes before any edit");
                // Looked up by the property name on the module, so the edit goes through the same
                // descriptor a property grid would use.
                PropertyDescriptor prop = TypeDescriptor.GetProperties(module)[propertyName];
                prop.SetValue(module, value);
                bool changed = ConfigManager.HasChanges(modules);
                ConfigManager.SaveConfiguration(modules);
                return changed;
            }
        }

        /// <summary>
        /// Arguments alternate key and value, so the count must be even; the file name holds a new
        /// GUID so tests never share a file.
        /// </summary>
        static string WriteConfig(params string[] keyValues)
        {
            StringBuilder sb = new StringBuilder("<?xml version=\"1.0\" encoding=\"utf-8\"?>\n<configuration>\n  <appSettings>\n");
            for (int i = 0; i < keyValues.Length; i += 2)
                sb.AppendFormat("    <add key=\"{0}\" value=\"{1}\" />\n", keyValues[i], keyValues[i + 1]);
            sb.Append("  </appSettings>\n</configuration>\n");
            string path = Path.Combine(Path.GetTempPath(), "cfgtest-" + Guid.NewGuid().ToString("N") + ".config");
            File.WriteAllText(path, sb.ToString());
            return path;
        }

        /// <summary>
        /// Creates a domain with the given config file, runs body against a Runner in it, and
        /// unloads the domain even when body throws.
        /// </summary>
        static T InDomain<T>(string configFile, Func<Runner, T> body)
        {
            AppDomainSetup setup = new AppDomainSetup
            {
                ApplicationBase = AppDomain.CurrentDomain.BaseDirectory,
                ConfigurationFile = configFile,
            };
            AppDomain domain = AppDomain.CreateDomain("config-test", null, setup);
            try
            {
                // Set on the new domain before the Runner is created and called.
                domain.SetData("UseExplicitConfigLocation", true);
                // Runner derives from MarshalByRefObject, so this returns a proxy and its calls
                // execute inside the new domain.
                Runner runner = (Runner)domain.CreateInstanceAndUnwrap(typeof(Runner).Assembly.FullName, typeof(Runner).FullName);
                return body(runner);
            }
            finally
            {
                AppDomain.Unload(domain);
            }
        }

        [Fact]
        public void LoadConfigFillsTypedFieldsWithDefaultsForAbsentKeys()
        {
            string secret = Convert.ToBase64String(Encoding.UTF8.GetBytes("pw"));
            string file = WriteConfig(
                "Test Settings.Name", "scanner",
                "Test Settings.Max Size", "5 MB",
                "Test Settings.Folder", "/tmp/logs",
                "Test Settings.Wait", "2 sec",
                "Test Settings.Secret", secret);
            // Only absent Count falls back to its default; the other fields come from the file.
            string loaded = InDomain(file, r => r.Load());
            Assert.Equal("scanner|7|5242880|/tmp/logs|2|pw", loaded);
        }

        [Fact]
        public void AnEditThroughTheDescriptorIsSeenAndSavedToTheConfig()
        {
            string file = WriteConfig("Test Settings.Name", "before");
            // True means the descriptor edit was seen as a change before saving.
            Assert.True(InDomain(file, r => r.EditAndSave("Name", "after")));
            Assert.Contains("after", File.ReadAllText(file));
            // A fresh domain rereads the saved file, so the new value must come from disk.
            Assert.StartsWith("after|", InDomain(file, r => r.Load()));
        }

        [Fact]
        public void ParsersAcceptTheirFormsAndRejectBadOnes()
        {
            // A bare number is bytes; KB multiplies by 1024, so "2 KB" gives 2048, with or without
            // a space before the unit.
            Assert.Equal(512L, ConfigFileSizeParser.ParseSize("512"));
            Assert.Equal(2048L, ConfigFileSizeParser.ParseSize("2 KB"));
            Assert.Equal(3L * 1024 * 1024 * 1024, ConfigFileSizeParser.ParseSize("3GB"));
            // Unknown units such as KiB and a unit without a number both throw.
            Assert.Throws<InvalidOperationException>(() => ConfigFileSizeParser.ParseSize("5 KiB"));
            Assert.Throws<InvalidOperationException>(() => ConfigFileSizeParser.ParseSize("MB"));

            // A bare number is milliseconds; min and h units are accepted, including fractions,
            // and "Infinite" gives a span of -1 tick.
            Assert.Equal(TimeSpan.FromMilliseconds(250), ConfigTimeSpanParser.ParseTimeSpan("250"));
            Assert.Equal(TimeSpan.FromMinutes(5), ConfigTimeSpanParser.ParseTimeSpan("5 min"));
            Assert.Equal(TimeSpan.FromHours(1.5), ConfigTimeSpanParser.ParseTimeSpan("1.5 h"));
            Assert.Equal(TimeSpan.FromTicks(-1), ConfigTimeSpanParser.ParseTimeSpan("Infinite"));
            Assert.Throws<InvalidOperationException>(() => ConfigTimeSpanParser.ParseTimeSpan("3 weeks"));
        }
    }
}
