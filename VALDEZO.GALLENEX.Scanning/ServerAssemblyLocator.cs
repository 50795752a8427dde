using System;
using System.Collections.Generic;
using System.Linq;
using System.Configuration;
using System.Reflection;
using System.IO;
using System.Threading;

/// <summary>
/// Provides services for resolving references to assemblies shared by the
/// server and it's dependent client application instances.  Resolves as
/// follows: looks in base dir first, then looks through any registered
/// assembly paths, and finally looks through any paths listed in the config
/// file AppSettings section (must have key starting with "Application.BinaryFolder")
/// </summary>
internal class ServerAssemblyLocator
{
    /// <summary>
    /// The name of the AppSetting key where AppDomain-specific assembly paths
    /// are specified.
    /// </summary>
    public const string AssemblyPathConfigKey = "Application.BinaryFolder";

    /// <summary>
    /// The named data slot on the current AppDomain where the explicit config
    /// file path is stored.
    /// </summary>
    public const string AppConfigDataName = "APP_CONFIG_FILE";

    /// <summary>
    /// The named data slot on the current AppDomain where UseExplicitConfigLocation
    /// is stored.  (Exists due to Activator.CreateInstance).
    /// </summary>
    private const string UseExplicitConfigLocationDataName = "UseExplicitConfigLocation";

    /// <summary>
    /// Gets or sets whether the config file stored in the AppConfigDataName
    /// data slot of the current AppDomain is used.
    /// </summary>
    public static bool UseExplicitConfigLocation
    {
        // A slot that was never set reads as false. A stored value that is not a bool would throw
        // on the cast.
        get
        {
            // Read flag from AppDomain data slot
            object aValue = AppDomain.CurrentDomain.GetData(UseExplicitConfigLocationDataName);
            return aValue != null && (bool)aValue;
        }
        // The value lives in AppDomain data rather than a static field, so each AppDomain keeps
        // its own flag.
        set
        {
            // Store flag in AppDomain data slot
            AppDomain.CurrentDomain.SetData(UseExplicitConfigLocationDataName, value);
        }
    }

    /// <summary>
    /// Handles the System.AppDomain.AssemblyResolve() event.  Register in
    /// dependent AppDomains that reference server types.
    /// </summary>
    /// <param name="sender">
    /// The object sending the event, presumably the current AppDomain.
    /// </param>
    /// <param name="args">
    /// The AssemblyName to resolve.
    /// </param>
    /// <returns>
    /// An Assembly reference or null if not resolved.
    /// </returns>
    public static Assembly AssemblyResolve(object sender, ResolveEventArgs args)
    {
        // Get name of assembly being resolved
        string aSimpleName = GetSimpleAssemblyName(args.Name);

        // Exit for system and microsoft assemblies
        if (aSimpleName.StartsWith("System", StringComparison.OrdinalIgnoreCase) ||
            aSimpleName.StartsWith("Microsoft", StringComparison.OrdinalIgnoreCase))
            return null;

        // Look for already loaded assemblies
        Assembly[] aLoadedAssemblies = AppDomain.CurrentDomain.GetAssemblies();

        // Try each loaded assemblies
        foreach (Assembly aLoadedAssembly in aLoadedAssemblies)
            // Check simple names - resolution is IGNORE version, alias and
            // everything else
            if (GetSimpleAssemblyName(aLoadedAssembly.FullName).Equals(
                aSimpleName, StringComparison.OrdinalIgnoreCase))
                // Return assembly
                return aLoadedAssembly;

        // Find assembly file
        string aLoadPath = ServerAssemblyLocator.FindAssemblyFile(aSimpleName);

        // If exists, attempt load and return results
        if(aLoadPath != null)
            return Assembly.LoadFrom(aLoadPath);

        // Return null if not resolved
        return null;
    }

    /// <summary>
    /// Extracts the simple name from a full assembly name - which is just the 
    /// part up until the first comma.
    /// </summary>
    /// <param name="fullAssemblyName">
    /// The full assembly name.
    /// </param>
    /// <returns>
    /// The simple assembly name.
    /// </returns>
    public static string GetSimpleAssemblyName(string fullAssemblyName)
    {
        // Trim input
        fullAssemblyName = fullAssemblyName.Trim();

        // Find where version info starts
        int idx = fullAssemblyName.IndexOf(',');

        // Return if already simple name
        if (idx == -1)
            return fullAssemblyName;
        
        // Return simple name
        return fullAssemblyName.Substring(0, idx).Trim();
    }

    /// <summary>
    /// Searches for the assembly file by name.  First checks base dir, then
    /// looking through registered assemblies, and finally looks through
    /// config paths.
    /// </summary>
    /// <param name="assemblyName">
    /// The name of the assembly to find.
    /// </param>
    /// <returns>
    /// The path to the found file or null in not found.
    /// </returns>
    public static string FindAssemblyFile(string assemblyName)
    {
        // Local vars
        string filePath = null;

        // Check base path
        if (assemblyName.EndsWith(".dll", StringComparison.OrdinalIgnoreCase) ||
            assemblyName.EndsWith(".exe", StringComparison.OrdinalIgnoreCase))
        {
            // Search as provided - includes the ext
            if (InternalFindAssemblyFile(assemblyName, out filePath))
            {
                // Return path found
                return filePath;
            }
        }
        else
        {
            // Search for absence of assembly name ext
            if (InternalFindAssemblyFile(assemblyName + ".dll", out filePath) ||
                InternalFindAssemblyFile(assemblyName + ".exe", out filePath))
            {
                // Return path found
                return filePath;
            }
        }

        // Return null if not found
        return null;
    }

    /// <summary>
    /// Implements the search for the assembly file.
    /// </summary>
    /// <param name="assemblyFileName">
    /// The assembly name (presumably with .dll or .exe ext).
    /// </param>
    /// <param name="assemblyFilePath">
    /// When this method returns, contains the path of the file found if
    /// assemblyFileName was found.
    /// </param>
    /// <returns>
    /// true if file found, false otherwise.
    /// </returns>
    private static bool InternalFindAssemblyFile(string assemblyFileName, out string assemblyFilePath)
    {
        // Check base path
        assemblyFilePath = Path.Combine(BasePath, assemblyFileName);
        // The base directory always wins. A copy found there hides any copy of the same name in
        // registered, bin or configured folders.
        if (File.Exists(assemblyFilePath))
        {
            // Return true
            return true;
        }

        // Get registered paths
        string[] assemblyDirs = _registeredAsmPaths;

        // Check paths if not null
        if (assemblyDirs != null)
        {
            // Try each
            foreach (string assemblyDir in assemblyDirs)
            {
                // Skip if non-existant directory
                if (Directory.Exists(assemblyDir) == false)
                    continue;
                
                // Search the directory
                if (FindFile(assemblyDir, assemblyFileName, false, out assemblyFilePath))
                    return true;
            }
        }

        // Check bin under base path
        string appBinPath = Path.Combine(BasePath, "bin");
        // Only the bin folder is searched recursively. Registered and configured folders are
        // checked at their top level only.
        if (Directory.Exists(appBinPath))
        {
            // Search bin folder first
            if (FindFile(appBinPath, assemblyFileName, true, out assemblyFilePath))
                return true;
        }

        // Get config settings
        foreach (string binDir in GetConfigAssemblyPaths())
        {
            // Search the directory
            if (FindFile(binDir, assemblyFileName, false, out assemblyFilePath))
                return true;
        }

        // Return false if not found
        return false;
    }

    /// <summary>
    /// Searches for assembly file in the specified directory.
    /// </summary>
    /// <param name="searchDir">
    /// The directory to search in.
    /// </param>
    /// <param name="fileName">
    /// Name of the file to find.
    /// </param>
    /// <param name="searchSubDirs">
    /// Whether or not to search sub directories.
    /// </param>
    /// <param name="filePath">
    /// When this method returns, contains the path of the file found.
    /// </param>
    /// <returns>
    /// true if file found, false otherwise.
    /// </returns>
    private static bool FindFile(string searchDir, string fileName, bool searchSubDirs, out string filePath)
    {
        // Check this dir
        filePath = Path.Combine(searchDir, fileName);
        // The subfolder walk is depth-first in the order GetDirectories returns, so the first
        // match found is used even if copies exist deeper or in sibling folders.
        if (File.Exists(filePath))
        {
            // Return true
            return true;
        }

        // Search sub dirs if allowed
        if (searchSubDirs)
        {
            // Try each
            foreach (string dir in Directory.GetDirectories(searchDir))
            {
                // Search the directory recursively
                if (FindFile(dir, fileName, true, out filePath))
                {
                    // Return true
                    return true;
                }
            }
        }

        // Return false if not found
        return false;
    }

    /// <summary>
    /// Gets the base path for the AppDomain.
    /// </summary>
    public static string BasePath
    {
        // This is the base directory of the current AppDomain, so a domain created with its own
        // ApplicationBase resolves against that folder.
        get
        {
            // Return base path
            return System.AppDomain.CurrentDomain.BaseDirectory;
        }
    }

    /// <summary>
    /// Registers the specified directories with this lookup service.
    /// </summary>
    /// <param name="paths">
    /// List of directories containing assemblies.
    /// </param>
    public static void RegisterAssemblyFilePaths(params string[] paths)
    { 
        // Readers take _registeredAsmPaths without the lock. A new array is built and swapped in
        // as a whole, so a reader sees either the old set or the new set, never a half-filled one.
        List<string> lst;
        lock (_regAsmPathLock)
        {
            // Check for existing paths
            if (_registeredAsmPaths == null)
                lst = new List<string>(paths.Length);
            else
                lst = new List<string>(_registeredAsmPaths);

            // Add new paths
            foreach (string path in paths)
                lst.Add(path);

            // Convert back to array and exchange atomically
            Interlocked.Exchange<string[]>(ref _registeredAsmPaths, lst.ToArray());
        }
    }
    /// <summary>
    /// This lock serializes writers only. Two concurrent registrations would otherwise each copy
    /// the old array and one set of additions would be lost.
    /// </summary>
    private static object _regAsmPathLock = new object();
    private static string[] _registeredAsmPaths;

    /// <summary>
    /// Gets the configured set of paths contained in the AppSettings section.
    /// </summary>
    /// <returns>
    /// Array of Application.BinaryFolder entry values.
    /// </returns>
    public static string[] GetConfigAssemblyPaths()
    {
        // Create if necessary
        if (_configAsmPaths == null)
        {
            // Don't create if we are already creating on this thread
            if (_creatingConfigAsmPaths)
                return new string[0];

            // Mark building on this thread
            _creatingConfigAsmPaths = true;
            // Reading configuration can load assemblies, which can raise AssemblyResolve and call
            // back into this method on the same thread. The thread-static flag stops that
            // recursion by returning an empty array. The finally block ensures a failed read does
            // not leave the flag set.
            try
            {
                // Get config first
                Configuration aConfig = null;
                if (UseExplicitConfigLocation)
                {
                    /* Mechanism to allow operation when outside of AppDomain
                     * boundry of an app and the app test harness is trying to
                     * resolve a type (presumably in the app). */
                    ExeConfigurationFileMap aFileMap = new ExeConfigurationFileMap();
                    // When the explicit flag is set, the APP_CONFIG_FILE slot must hold a value,
                    // or ToString throws.
                    aFileMap.ExeConfigFilename = AppDomain.CurrentDomain.GetData(AppConfigDataName).ToString();
                    aFileMap.LocalUserConfigFilename = aFileMap.ExeConfigFilename;
                    aConfig = ConfigurationManager.OpenMappedExeConfiguration(aFileMap, ConfigurationUserLevel.None);
                }
                else
                { 
                    // Look for valid config file
                    if (!string.IsNullOrEmpty(System.AppDomain.CurrentDomain.SetupInformation.ConfigurationFile)
                        && File.Exists(System.AppDomain.CurrentDomain.SetupInformation.ConfigurationFile))
                    {
                        /* Mechanism to assign config file to AppDomain running
                         * in standard app host application by providing a valid
                         * AppDomainSetup object info instance. */
                        ExeConfigurationFileMap aFileMap = new ExeConfigurationFileMap();
                        aFileMap.ExeConfigFilename = System.AppDomain.CurrentDomain.SetupInformation.ConfigurationFile;
                        aFileMap.LocalUserConfigFilename = aFileMap.ExeConfigFilename;
                        aConfig = ConfigurationManager.OpenMappedExeConfiguration(aFileMap, ConfigurationUserLevel.None);
                    }
                }

                // Create configured path list
                List<string> pathList = new List<string>();

                // Skip if no config
                if (aConfig != null)
                {
                    // Look through app settings
                    foreach (KeyValueConfigurationElement kvp in aConfig.AppSettings.Settings)
                    {
                        // Look for bin folder key
                        if (kvp.Key.StartsWith(AssemblyPathConfigKey))
                        {
                            // Check if source file
                            if (!string.IsNullOrEmpty(kvp.ElementInformation.Source))
                            {
                                // Check if relative path
                                if (kvp.Value.StartsWith("."))
                                {
                                    // Combine base config folder with path
                                    pathList.Add(Path.GetFullPath(Path.Combine(
                                        Path.GetDirectoryName(kvp.ElementInformation.Source),
                                        kvp.Value)));
                                }
                                else
                                {
                                    // Add path
                                    pathList.Add(kvp.Value);
                                }
                            }
                            else
                            {
                                // Add path
                                pathList.Add(kvp.Value);
                            }
                        }
                    }
                }

                // Exchange for thread-safety
                Interlocked.Exchange<string[]>(ref _configAsmPaths, pathList.ToArray());
            }
            finally
            {
                // If building the list threw, _configAsmPaths stays null and the next call tries
                // again.
                _creatingConfigAsmPaths = false;
            }
        }

        // return array
        return _configAsmPaths;
    }
    /// <summary>
    /// The flag is per thread, so another thread may build the list at the same moment. The last
    /// one to finish wins, and both lists come from the same configuration.
    /// </summary>
    [ThreadStatic]
    private static bool _creatingConfigAsmPaths = false;
    /// <summary>
    /// The list is cached once built and never refreshed, so configuration changes made later are
    /// not seen.
    /// </summary>
    private static string[] _configAsmPaths;

    /// <summary>
    /// Gets the set of known assemblies.  First assigns any assemblies in
    /// BasePath, then next in In BasePath\bin, and finally any in directories
    /// listed in AppSetting section of configuration file (key must start with
    /// Application.BinaryFolder).  Only allows for unique assembly file file
    /// names while enumerating.  If duplicates are found the first one found is
    /// used.
    /// </summary>
    public static ICollection<string> AssemblyFilePaths
    {
        // The folders are walked on every access, nothing is cached. Precedence is the same as in
        // the resolve path: base folder, then bin with its subfolders, then configured folders.
        get
        {
            // Make list and dict for tracking assemblies
            List<string> files = new List<string>();
            // Names are compared ignoring case, so "Lib.dll" and "lib.DLL" in different folders
            // count as one entry. The first one found is kept.
            Dictionary<string, string> fileDict = new Dictionary<string,string>(StringComparer.OrdinalIgnoreCase);

            // Enumerate base path
            AddAssemblies(BasePath, false, files, fileDict);

            // Enumerate bin folder
            string binPath = Path.Combine(BasePath, "bin");
            if (Directory.Exists(binPath))
                AddAssemblies(binPath, true, files, fileDict);

            // Read spec'ed bin folder from config
            foreach (string configPath in ServerAssemblyLocator.GetConfigAssemblyPaths())
            {
                // Enumerate config folders
                if (Directory.Exists(configPath))
                    AddAssemblies(configPath, false, files, fileDict);
            }

            // Return list
            return files.ToArray();
        }
    }

    /// <summary>
    /// Adds assemblies to list and dictionary.
    /// </summary>
    /// <param name="searchDir">
    /// Path to search.
    /// </param>
    /// <param name="searchSubDirs">
    /// Whether or not to search SubDirs.
    /// </param>
    /// <param name="assemblyList">
    /// List of assemblies to add to.
    /// </param>
    /// <param name="assemblyDict">
    /// Dictionary of assemblies to add to and check against.
    /// </param>
    private static void AddAssemblies(string searchDir, bool searchSubDirs,
        List<string> assemblyList, Dictionary<string,string> assemblyDict)
    {
        // Get dir info
        DirectoryInfo di = new DirectoryInfo(searchDir);

        // Search base path
        foreach (FileInfo fi in di.GetFiles("*.dll"))
        {
            // Get assembly name
            string fileName = Path.GetFileNameWithoutExtension(fi.Name);

            // Exclude vshost
            if (fileName.IndexOf(".vshost", StringComparison.OrdinalIgnoreCase) != -1)
                continue;

            // Check if already present
            if (assemblyDict.ContainsKey(fileName))
                continue;

            // Add file
            assemblyList.Add(fi.FullName);
            // The key is the name without its extension. When a .dll and an .exe share a name, the
            // .dll is scanned first and is the one kept.
            assemblyDict.Add(fileName, fi.FullName);
        }

        // Search exes too
        foreach (FileInfo fi in di.GetFiles("*.exe"))
        {
            // Get assembly name
            string fileName = Path.GetFileNameWithoutExtension(fi.Name);

            // Exclude vshost
            if (fileName.IndexOf(".vshost", StringComparison.OrdinalIgnoreCase) != -1)
                continue;

            // Check if already present
            if (assemblyDict.ContainsKey(fileName))
                continue;

            // Add file
            assemblyList.Add(fi.FullName);
            // Callers check bin and configured folders with Directory.Exists before calling, so
            // GetFiles is not reached for a missing folder.
            assemblyDict.Add(fileName, fi.FullName);
        }

        // Search subdirs if allowed
        if (searchSubDirs)
        {
            // Search other dirs recursively
            foreach (DirectoryInfo otherDi in di.GetDirectories())
            {
                // Add assemblies
                AddAssemblies(otherDi.FullName, searchSubDirs, assemblyList, assemblyDict);
            }
        }
    }
}
