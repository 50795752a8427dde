/*
 * Resolves assemblies the runtime cannot find by searching a fixed series of folders, and lists
 * every assembly file across the same folders. AssemblyResolve first reuses an already-loaded
 * assembly with the same simple name. It then has FindAssemblyFile try the AppDomain base
 * directory, paths added through RegisterAssemblyFilePaths, the bin folder with its subfolders,
 * and folders named by Application.BinaryFolder appSettings entries. The configured folders are
 * read once from the configuration file and cached. A per-thread flag stops that read from
 * recursing when opening the configuration itself triggers assembly resolution.
 */
using System;
using System.Collections.Generic;
using System.Configuration;
using System.IO;
using System.Reflection;
using System.Threading;
using System.Web;


internal class ServerAssemblyLocator
{
        public const string AssemblyPathConfigKey = "Application.BinaryFolder";
        public const string AppConfigDataName = "APP_CONFIG_FILE";
        private const string UseExplicitConfigLocationDataName = "UseExplicitConfigLocation";
        private static object _regAsmPathLock = new object();
        private static string[] _registeredAsmPaths;
        /// <summary>
        /// Per-thread re-entry flag for GetConfigAssemblyPaths. Because it is ThreadStatic, a
        /// resolve on another thread during the build does not see it.
        /// </summary>
        [ThreadStatic]
        private static bool _creatingConfigAsmPaths = false;
        /// <summary>
        /// Null until the first build completes. After that it holds the cached result, which may
        /// be an empty array.
        /// </summary>
        private static string[] _configAsmPaths;

        public static bool UseExplicitConfigLocation
        {
            get
            {
                // Stored as AppDomain data, and reads false when nothing has been set. When it is
                // true, ConfigContainer and GetConfigAssemblyPaths both open the file named by
                // APP_CONFIG_FILE.
                object data = AppDomain.CurrentDomain.GetData(UseExplicitConfigLocationDataName);
                return data != null && (bool)data;
            }
            set { AppDomain.CurrentDomain.SetData(UseExplicitConfigLocationDataName, value); }
        }

        public static Assembly AssemblyResolve(object sender, ResolveEventArgs args)
        {
            string asmName = GetSimpleAssemblyName(args.Name);
            string asmFileName;

            // Names beginning with System or Microsoft are left to the runtime, and returning null
            // lets its normal load failure stand.
            if (!asmName.StartsWith("System", StringComparison.OrdinalIgnoreCase)
                && !asmName.StartsWith("Microsoft", StringComparison.OrdinalIgnoreCase))
            {
                // First check already loaded assemblies before going searching for files.
                foreach (Assembly loadedAsm in AppDomain.CurrentDomain.GetAssemblies())
                {
                    // If this is the one, return it.
                    if (GetSimpleAssemblyName(loadedAsm.FullName).Equals(asmName, StringComparison.OrdinalIgnoreCase))
                        return loadedAsm;
                }

                // This is the first time the assembly is getting requested, try to locate it.
                asmFileName = FindAssemblyFile(asmName);
                // Once loaded here, a later request for the same name is answered by the
                // loaded-assembly scan above, not by loading the file again.
                if (asmFileName != null)
                    return Assembly.LoadFrom(asmFileName);
            }

            return null;
        }

        public static string GetSimpleAssemblyName(string fullAssemblyName)
        {
            fullAssemblyName = fullAssemblyName.Trim();
            int commaIndex = fullAssemblyName.IndexOf(',');
            if (commaIndex == -1)
                return fullAssemblyName;

            return fullAssemblyName.Substring(0, commaIndex).Trim();
        }

        public static string FindAssemblyFile(string assemblyName)
        {
            string assemblyFilePath = null;

            // Example: "Foo" tries Foo.dll in every location before trying Foo.exe anywhere, while
            // "Foo.dll" is tried exactly as given.
            if (assemblyName.EndsWith(".dll", StringComparison.OrdinalIgnoreCase) ||
                assemblyName.EndsWith(".exe", StringComparison.OrdinalIgnoreCase))
            {
                if (InternalFindAssemblyFile(assemblyName, ref assemblyFilePath))
                    return assemblyFilePath;
            }
            else
            {
                // Call one at a time to avoid recursion table on assemblies that end with the .dll,
                // but appended after the assembly name.
                if (InternalFindAssemblyFile(assemblyName + ".dll", ref assemblyFilePath)
                    || InternalFindAssemblyFile(assemblyName + ".exe", ref assemblyFilePath))
                    return assemblyFilePath;
            }
            return null;
        }

        /// <summary>
        /// Returns true with assemblyFilePath set to the file found. On false it holds the last
        /// path tried, so FindAssemblyFile returns null instead. The first match wins, so a copy in
        /// the base directory shadows one in any later location.
        /// </summary>
        private static bool InternalFindAssemblyFile(string assemblyFileName, ref string assemblyFilePath)
        {
            // Look in the local folder first
            assemblyFilePath = Path.Combine(BasePath, assemblyFileName);
            if (File.Exists(assemblyFilePath))
                return true;

            // Search in the registered assembly folders
            string[] registeredAsmPaths = _registeredAsmPaths;
            if (registeredAsmPaths != null)
            {
                foreach (string asmPath in registeredAsmPaths)
                {
                    // If the directory exists, try to find the file in it and subfolders
                    if (Directory.Exists(asmPath) && FindFile(asmPath, assemblyFileName, false, ref assemblyFilePath))
                        return true;
                }
            }

            // If web folder, try the bin folder
            string binPath = Path.Combine(BasePath, "bin");
            // The bin folder is the only location searched recursively, depth first.
            if (Directory.Exists(binPath) && FindFile(binPath, assemblyFileName, true, ref assemblyFilePath))
                return true;

            // Look in the config specified folders.
            foreach (string configAsmPath in GetConfigAssemblyPaths())
            {
                // Configured folders are not checked for existence first. A missing one just
                // yields no file, because subfolders are not listed here.
                if (FindFile(configAsmPath, assemblyFileName, false, ref assemblyFilePath))
                    return true;
            }

            return false;
        }

        /// <summary>
        /// Checks searchDir itself before descending. Each subfolder, taken in the order
        /// Directory.GetDirectories returns, is fully searched before the next.
        /// </summary>
        private static bool FindFile(string searchDir, string fileName, bool searchSubDirs, ref string filePath)
        {
            filePath = Path.Combine(searchDir, fileName);
            if (File.Exists(filePath))
                return true;

            if (searchSubDirs)
            {
                foreach (string subfolder in Directory.GetDirectories(searchDir))
                {
                    if (FindFile(subfolder, fileName, true, ref filePath))
                        return true;
                }
            }
            return false;
        }

        public static string BasePath
        {
            get
            {
                return AppDomain.CurrentDomain.BaseDirectory;
            }
        }

        /// <summary>
        /// Registers the assembly file paths.
        /// </summary>
        /// <param name="paths">The paths.</param>
        public static void RegisterAssemblyFilePaths(params string[] paths)
        {
            List<string> newAssemblyPaths;
            // Copy-on-write: a new array holding the old paths followed by the new ones replaces
            // the field, so readers holding the old array are unaffected. The lock keeps two
            // concurrent registrations from dropping each other's paths. Duplicate paths are kept.
            lock (_regAsmPathLock)
            {
                if (_registeredAsmPaths == null)
                    newAssemblyPaths = new List<string>(paths.Length);
                else
                    newAssemblyPaths = new List<string>(_registeredAsmPaths);

                foreach (string path in paths)
                    newAssemblyPaths.Add(path);

                Interlocked.Exchange(ref _registeredAsmPaths, newAssemblyPaths.ToArray());
            }
        }

        public static string[] GetConfigAssemblyPaths()
        {
            if (_configAsmPaths == null)
            {
                // This is needed because the get of the ConfigurationManager will call the assembly resolver
                // which will cause the code to recursively execute this method.
                if (_creatingConfigAsmPaths)
                    return new string[0];

                _creatingConfigAsmPaths = true;
                try
                {
                    Configuration config = null;
                    if (UseExplicitConfigLocation)
                    {
                        ExeConfigurationFileMap configFile = new ExeConfigurationFileMap();
                        configFile.ExeConfigFilename = AppDomain.CurrentDomain.GetData("APP_CONFIG_FILE").ToString();
                        configFile.LocalUserConfigFilename = configFile.ExeConfigFilename;
                        config = ConfigurationManager.OpenMappedExeConfiguration(configFile, ConfigurationUserLevel.None);
                    }
                    else if (!string.IsNullOrEmpty(AppDomain.CurrentDomain.SetupInformation.ConfigurationFile)
                             && File.Exists(AppDomain.CurrentDomain.SetupInformation.ConfigurationFile))
                    {
                        // Load all into a configuration container
                        ExeConfigurationFileMap configFile = new ExeConfigurationFileMap();
                        configFile.ExeConfigFilename = AppDomain.CurrentDomain.SetupInformation.ConfigurationFile;
                        configFile.LocalUserConfigFilename = configFile.ExeConfigFilename;
                        config = ConfigurationManager.OpenMappedExeConfiguration(configFile, ConfigurationUserLevel.None);
                    }

                    List<string> configAsmPaths = new List<string>();
                    if (config != null)
                    {
                        // Find the assembly path keys.
                        foreach (KeyValueConfigurationElement element in config.AppSettings.Settings)
                        {
                            // Any key beginning with Application.BinaryFolder counts, so several
                            // folders can be given using distinct suffixes. The comparison is
                            // case-sensitive.
                            if (element.Key.StartsWith(AssemblyPathConfigKey))
                            {
                                if (!string.IsNullOrEmpty(element.ElementInformation.Source))
                                {
                                    // If the configured path is relative, prefix with the config file path.
                                    if (element.Value.StartsWith("."))
                                        configAsmPaths.Add(Path.GetFullPath(Path.Combine(Path.GetDirectoryName(element.ElementInformation.Source), element.Value)));
                                    else
                                        configAsmPaths.Add(element.Value);
                                }
                                else
                                    configAsmPaths.Add(element.Value);
                            }
                        }
                    }
                    // If two threads build at once, each publishes a complete array, and whichever
                    // exchange runs last is kept.
                    Interlocked.Exchange(ref _configAsmPaths, configAsmPaths.ToArray());
                }
                finally
                {
                    _creatingConfigAsmPaths = false;
                }
            }
            return _configAsmPaths;
        }

        /// <summary>
        /// Builds a fresh list on each get and does not include registered paths. Names are
        /// deduplicated case-insensitively by file name without extension, and the first one found
        /// wins. The search order is the base directory, then bin and its subfolders, then
        /// configured folders that exist.
        /// </summary>
        public static ICollection<string> AssemblyFilePaths
        {
            get
            {
                List<string> fileList = new List<string>();
                Dictionary<string, string> uniqueNames = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);

                AddAssemblies(BasePath, false, fileList, uniqueNames);

                // Web Folder case
                string binPath = Path.Combine(BasePath, "bin");
                if (Directory.Exists(binPath))
                    AddAssemblies(binPath, true, fileList, uniqueNames);

                foreach (string configAsmPath in GetConfigAssemblyPaths())
                {
                    if (Directory.Exists(configAsmPath))
                        AddAssemblies(configAsmPath, false, fileList, uniqueNames);
                }

                return fileList.ToArray();
            }
        }

        #region Assembly Finding Methods

        private static void AddAssemblies(string searchDir, bool searchSubDirs, List<string> assemblyList, Dictionary<string, string> assemblyDict)
        {
            DirectoryInfo ownerDir = new DirectoryInfo(searchDir);
            string assemblyFileName;
            foreach (string pattern in new string[] { "*.dll", "*.exe" })
            {
                foreach (FileInfo ownerFile in ownerDir.GetFiles(pattern))
                {
                    assemblyFileName = Path.GetFileNameWithoutExtension(ownerFile.Name);

                    // If the file name has the .vshost in the name, don't add it.
                    if ((assemblyFileName.IndexOf(".vshost", StringComparison.OrdinalIgnoreCase) == -1) && !assemblyDict.ContainsKey(assemblyFileName))
                    {
                        // These are unique
                        assemblyList.Add(ownerFile.FullName);
                        assemblyDict.Add(assemblyFileName, ownerFile.FullName);
                    }
                }
            }
            // Subfolders are added after the folder's own files, so a parent's copy of a name
            // shadows any copy in its subfolders.
            if (searchSubDirs)
            {
                foreach (DirectoryInfo subDir in ownerDir.GetDirectories())
                    AddAssemblies(subDir.FullName, searchSubDirs, assemblyList, assemblyDict);
            }
        }
        #endregion
    }
