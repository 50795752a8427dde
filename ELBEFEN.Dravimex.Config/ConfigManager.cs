/*
 * Binds fields of classes marked with an enabled ConfigObjectAttribute to application
 * configuration values, and builds the grouped module list an editing UI shows and saves. Loading
 * walks a type's config-marked fields, derives a ConfigKey for each from the category, attribute
 * and field, creates a ConfigProperty and calls UpdateApplicationSource on it.
 * ResolveConfigurationModules walks the same fields without an instance and groups the properties
 * by module name. It then sorts the groups and appends unclaimed appSettings. The shared state is
 * a lazily created ConfigContainer, guarded by _lock and cleared by RefreshConfiguration, plus a
 * configuration-mode flag.
 */
using System;
using System.Collections.Generic;
using System.Configuration;
using System.IO;
using System.Threading;
using ELBEFEN.Dravimex.Config.ComponentModel;
using System.Reflection;

namespace ELBEFEN.Dravimex.Config
{
	public static class ConfigManager
	{
		/// <summary>
		/// Computed once, when the class is initialized, from the executing assembly's full name.
		/// </summary>
		private static readonly string ConfigAssemblyName = ServerAssemblyLocator.GetSimpleAssemblyName(Assembly.GetExecutingAssembly().FullName);
		/// <summary>
		/// True only when asm directly references this assembly; transitive references are not
		/// followed, and names are compared with ordinal, case-sensitive string equality.
		/// </summary>
		public static bool IsConfiguredAssembly(Assembly asm)
		{
			foreach (var an in asm.GetReferencedAssemblies())
			{
				if (an.Name == ConfigAssemblyName) return true;
			}
			return false;
		}

		/// <summary>
		/// Null until first read and again after RefreshConfiguration, so the next read builds a
		/// fresh container.
		/// </summary>
		private static ConfigContainer _configuration;

		/// <summary>
		/// Double-checked creation: the outer null test skips the lock once a container exists, and
		/// the inner test stops two racing threads from each creating one.
		/// </summary>
		internal static ConfigContainer ApplicationConfiguration
		{
			get
			{
				if (_configuration == null)
				{
					lock (_lock)
					{
						if (_configuration == null)
							Interlocked.Exchange(ref _configuration, new ConfigContainer());
						return _configuration;
					}
				}
				return _configuration;
			}
		}

		/// <summary>
		/// Only drops the cached container; nothing is reloaded until ApplicationConfiguration is
		/// next read.
		/// </summary>
		public static void RefreshConfiguration()
		{
			lock (_lock)
			{
				Interlocked.Exchange(ref _configuration, null);
			}
		}

		/// <summary>
		/// Guards both lazy creation and reset of _configuration.
		/// </summary>
		private static object _lock = new object();

		/// <summary>
		/// Backs InConfigurationMode and starts as false.
		/// </summary>
		private static TSBool _inConfigMode = new TSBool(false);
		public static bool InConfigurationMode { get { return _inConfigMode.Value; } set { _inConfigMode.Value = value; } }


		#region Attribute Extensions

		/// <summary>
		/// Reads only attributes declared directly on the provider. T is not constrained to
		/// Attribute, so an interface such as IConfigurationAssembly can be searched for. Returns
		/// default(T) (null for reference types) when none is found.
		/// </summary>
		internal static T FindAttribute<T>(ICustomAttributeProvider provider)
		{
			var attribs = provider.GetCustomAttributes(typeof(T), false);
			if (attribs != null && attribs.Length > 0)
				return (T)attribs[0];
			return default(T);
		}

		/// <summary>
		/// Unlike the provider overload, this walks base classes and returns the most-derived
		/// match.
		/// </summary>
		internal static T FindAttribute<T>(Type searchType) where T : Attribute
		{
			var attribs = FindAttributes<T>(searchType);
			if (attribs != null && attribs.Length > 0)
				return attribs[0];
			return default(T);
		}

		/// <summary>
		/// At most one attribute per class level, ordered from the given type down toward its
		/// bases.
		/// </summary>
		internal static T[] FindAttributes<T>(Type searchType) where T : Attribute
		{
			var attribs = new List<T>();
			FindAttributes(searchType, attribs);
			return attribs.ToArray();
		}

		/// <summary>
		/// Recursion stops at object or a null base; even if several attributes sit on one class,
		/// only the first is taken.
		/// </summary>
		private static void FindAttributes<T>(Type searchType, List<T> attribs) where T : Attribute
		{
			var newAttribs = searchType.GetCustomAttributes(typeof(T), false);
			if (newAttribs != null && newAttribs.Length > 0)
				attribs.Add((T)newAttribs[0]);
			if (searchType.BaseType != null && searchType.BaseType != typeof(object))
				FindAttributes(searchType.BaseType, attribs);
		}

		/// <summary>
		/// The predicate is tried derived-first and the first true result wins. For example, a
		/// subclass with a null category and a base with "Mail" yields "Mail".
		/// </summary>
		internal static TValue GetAttributeValue<TAttribute, TValue>(Type searchType, AttribPredicate<TAttribute, TValue> predicate, TValue defaultValue) where TAttribute : Attribute
		{
			var attribs = FindAttributes<TAttribute>(searchType);
			TValue value;
			foreach (var attrib in attribs)
			{
				if (predicate(attrib, out value))
					return value;
			}
			return defaultValue;
		}

		#endregion

		#region Load Config

		/// <summary>
		/// Without FlattenHierarchy or DeclaredOnly, GetFields skips private instance fields and
		/// all static fields of base classes. That is why the loaders walk BaseType themselves.
		/// </summary>
		private static readonly BindingFlags InstanceBindingFlags = BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic;
		private static readonly BindingFlags StaticBindingFlags = BindingFlags.Static | BindingFlags.Public | BindingFlags.NonPublic;

		/// <summary>
		/// Uses obj's runtime type; does nothing unless that type or a base carries an enabled
		/// ConfigObjectAttribute.
		/// </summary>
		public static void LoadConfig(object obj)
		{
			LoadConfig(obj.GetType(), obj, InstanceBindingFlags);
		}

		/// <summary>
		/// Skips the ConfigObjectAttribute check entirely and uses the given category for every
		/// level of the hierarchy.
		/// </summary>
		public static void LoadConfig(object obj, string defaultConfigKeyCategory)
		{
			LoadConfig(obj.GetType(), obj, InstanceBindingFlags, defaultConfigKeyCategory);
		}

		/// <summary>
		/// Static fields only, with no instance to bind to.
		/// </summary>
		public static void LoadConfig(Type type)
		{
			LoadConfig(type, null, StaticBindingFlags);
		}

		/// <summary>
		/// The category comes from the most-derived attribute only. A subclass with [ConfigObject]
		/// and no category over a base with "Mail" loads with null here, while
		/// GetDefaultConfigKeyCategory would return "Mail".
		/// </summary>
		private static void LoadConfig(Type type, object obj, BindingFlags fieldBindingFlags)
		{
			var configObjAttrib = FindAttribute<ConfigObjectAttribute>(type);
			if (configObjAttrib != null && !configObjAttrib.Disable)
				LoadConfig(type, obj, fieldBindingFlags, configObjAttrib.DefaultConfigKeyCategory);
		}

		/// <summary>
		/// Each config-marked field gets a key and a property bound to obj (null for statics),
		/// which is then updated from the application source.
		/// </summary>
		private static void LoadConfig(Type type, object obj, BindingFlags fieldBindingFlags, string defaultConfigKeyCategory)
		{
			foreach (var field in type.GetFields(fieldBindingFlags))
			{
				ConfigPropertyAttribute propAttrib;
				if (ConfigPropertyAttribute.IsConfigProperty(field, out propAttrib))
				{
					var configKey = new ConfigKey(defaultConfigKeyCategory, propAttrib, field);
					var configProp = propAttrib.CreateConfigProperty(configKey, obj, field);
					if (configProp != null)
						configProp.UpdateApplicationSource();
				}
			}

			// Only instance loads recurse into bases, reusing the same category; static loads stay
			// on the given type.
			if (obj != null && type.BaseType != null && type.BaseType != typeof(object))
				LoadConfig(type.BaseType, obj, fieldBindingFlags, defaultConfigKeyCategory);
		}

		/// <summary>
		/// Covers only assemblies already loaded and marked with IConfigurationAssembly. Assemblies
		/// loaded later need another call.
		/// </summary>
		public static void LoadStaticConfig()
		{
			foreach (Assembly asm in AppDomain.CurrentDomain.GetAssemblies())
			{
				var asmConfigAttrib = FindAttribute<IConfigurationAssembly>(asm);
				if (asmConfigAttrib != null)
				{
					try
					{
						foreach (var type in asm.GetTypes())
							LoadStaticConfigFromType(type);
					}
					catch (ReflectionTypeLoadException rtle)
					{
						// Types that failed to load appear as null entries in rtle.Types, so the
						// rest are still loaded.
						foreach (Type type in rtle.Types)
						{
							if (type != null)
								LoadStaticConfigFromType(type);
						}
					}
				}
			}
		}

		private static void LoadStaticConfigFromType(Type type)
		{
			var configObjAttrib = FindAttribute<ConfigObjectAttribute>(type);
			if (configObjAttrib != null && !configObjAttrib.Disable)
			{
				LoadConfig(type);
			}
		}

		#endregion

		#region Load Individually

		/// <summary>
		/// Reads a value without touching any field; the category is the first non-empty one found
		/// along the class hierarchy.
		/// </summary>
		public static object LoadInstanceConfigValue(Type type, string fieldName)
		{
			string configCategory = ConfigObjectAttribute.GetDefaultConfigKeyCategory(type);
			return LoadInstanceConfigValue(type, fieldName, configCategory);
		}

		/// <summary>
		/// Matches by field name level by level, derived first. A name that matches a non-config
		/// field falls through to the base type.
		/// </summary>
		private static object LoadInstanceConfigValue(Type type, string fieldName, string configCategory)
		{
			foreach (var field in type.GetFields(BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic))
			{
				if (fieldName == field.Name)
				{
					ConfigPropertyAttribute propAttrib;
					ConfigKey configKey;
					var configProp = ResolveConfigField(configCategory, type, field, out propAttrib, out configKey);
					if (configProp != null)
					{
						// A resolved property with neither value nor default yields null at once,
						// without searching base types.
						if (configProp.IsValueSet || configProp.IsDefaultValueSet)
							return configProp.GetApplicationValue();
						return null;
					}
				}
			}
			if (type.BaseType != null && type.BaseType != typeof(object))
				return LoadInstanceConfigValue(type.BaseType, fieldName, configCategory);
			return null;
		}

		/// <summary>
		/// Throws InvalidOperationException when the type has no ConfigObjectAttribute; Disable is
		/// not consulted. Unlike LoadConfig(Type), this searches static fields of base types too,
		/// and returns null when no key matches.
		/// </summary>
		internal static ConfigProperty LoadConfigProperty(Type type, ConfigKey configKey)
		{
			var configObjAttrib = FindAttribute<ConfigObjectAttribute>(type);
			if (configObjAttrib == null) throw new InvalidOperationException();

			string defaultConfigKeyCategory = configObjAttrib.DefaultConfigKeyCategory;
			for (var searchType = type; searchType != null && searchType != typeof(object); searchType = searchType.BaseType)
			foreach (var field in searchType.GetFields(StaticBindingFlags))
			{
				ConfigPropertyAttribute propAttrib;
				if (ConfigPropertyAttribute.IsConfigProperty(field, out propAttrib))
				{
					var asmConfigKey = new ConfigKey(defaultConfigKeyCategory, propAttrib, field);
					// The first static field whose derived key compares equal to configKey is
					// created, updated and returned.
					if (asmConfigKey == configKey)
					{
						var configProp = propAttrib.CreateConfigProperty(configKey, null, field);
						if (configProp != null)
						{
							configProp.UpdateApplicationSource();
							return configProp;
						}
					}
				}
			}
			return null;
		}

		#endregion

		#region Build Config UI

		/// <summary>
		/// Default level, with every loaded assembly searched.
		/// </summary>
		public static ConfigModule[] ResolveConfigurationModules()
		{
			return ResolveConfigurationModules(ConfigurationSupportLevel.Default, null, null);
		}

		public static ConfigModule[] ResolveConfigurationModules(ConfigurationSupportLevel level, Assembly[] assembliesToCheck)
		{
			return ResolveConfigurationModules(level, assembliesToCheck, null);
		}

		public static ConfigModule[] ResolveConfigurationModules(ConfigurationSupportLevel level, Type[] typesToCheck)
		{
			return ResolveConfigurationModules(level, null, typesToCheck);
		}

		/// <summary>
		/// None returns an empty array with no "Other" module. Discover loads bin assemblies only
		/// when no explicit list is given. Without Declared, only unclaimed appSettings are listed.
		/// Module names are merged case-insensitively, so "Mail" and "mail" share the first group
		/// created.
		/// </summary>
		private static ConfigModule[] ResolveConfigurationModules(ConfigurationSupportLevel level, Assembly[] assembliesToCheck, Type[] typesToCheck)
		{
			if (level == ConfigurationSupportLevel.None)
				return new ConfigModule[0];

			if (assembliesToCheck == null && typesToCheck == null && (level & ConfigurationSupportLevel.Discover) == ConfigurationSupportLevel.Discover)
				LoadAllAssemblies();

			var modules = new Dictionary<string, ConfigModuleData>(StringComparer.OrdinalIgnoreCase);

			if ((level & ConfigurationSupportLevel.Declared) == ConfigurationSupportLevel.Declared)
			{
				if (typesToCheck != null)
				{
					// Configuration by explicitly passed Types
					foreach (Type type in typesToCheck)
					{
						// Explicitly passed types need no IConfigurationAssembly on their
						// assembly; their module defaults come from that assembly or the built-in
						// default.
						var moduleAttrib = FindAttribute<ConfigModuleAttribute>(type.Assembly);
						if (moduleAttrib == null)
							moduleAttrib = ConfigModuleAttribute.DefaultModuleAttribute;

						ResolveType(moduleAttrib, type, modules);
					}
				}
				else
				{
					// Configuration generated from all deployed assemblies and their types, and any explicitly defined ConfigPropertyAttribute's within
					if (assembliesToCheck == null)
						assembliesToCheck = AppDomain.CurrentDomain.GetAssemblies();

					foreach (Assembly asm in assembliesToCheck)
					{
						// Assemblies without IConfigurationAssembly contribute nothing, not even
						// assembly-level properties.
						var asmConfigAttrib = FindAttribute<IConfigurationAssembly>(asm);
						if (asmConfigAttrib != null)
						{
							// Get default from assembly unless overridden by specific type.
							var asmModuleAttrib = FindAttribute<ConfigModuleAttribute>(asm);
							if (asmModuleAttrib == null)
								asmModuleAttrib = ConfigModuleAttribute.DefaultModuleAttribute;

							try
							{
								foreach (Type type in asm.GetTypes())
								{
									ResolveType(asmModuleAttrib, type, modules);
								}
							}
							catch (ReflectionTypeLoadException rtle)
							{
								foreach (Type type in rtle.Types)
								{
									if (type != null)
										ResolveType(asmModuleAttrib, type, modules);
								}
							}

							// Look for ConfigPropertyAttributes declared on the assembly itself

							var explicitPropAttribs = asm.GetCustomAttributes(typeof(ConfigPropertyAttribute), false);
							// Assembly-level properties get a null category and no field;
							// moduleData starts null each time, so each one looks up its own
							// module.
							foreach (ConfigPropertyAttribute propAttrib in explicitPropAttribs)
							{
								var configKey = new ConfigKey(null, propAttrib, null);
								var configProp = propAttrib.CreateConfigProperty(configKey, null, null);
								if (configProp != null)
								{
									ConfigModuleData moduleData = null;
									AddResolvedConfigProperty(asmModuleAttrib, configKey, propAttrib, configProp, ref moduleData, modules);
								}
							}
						}
					}
				}
			}

			// Sort modules by section, then modulename
			var module_list = new List<ConfigModule>(modules.Count + 1);
			foreach (var moduleData in modules.Values)
				module_list.Add(new ConfigModule(moduleData.ModuleAttribute, moduleData.Properties.Values));

			// SortOrder first, then name. "Other" is appended after sorting, so it always comes
			// last.
			module_list.Sort(ConfigModuleSortCompare);

			// appSettings not claimed by any resolved module are listed in a special module called "Other"
			var properties = new Dictionary<ConfigKey, ConfigProperty>();
			// Each appSetting key is checked against every resolved module; the properties
			// dictionary keeps a key from being added twice.
			foreach (KeyValueConfigurationElement aspxAppSetting in ApplicationConfiguration.Configuration.AppSettings.Settings)
			{
				var configKey = new ConfigKey(aspxAppSetting.Key);
				bool found = false;
				foreach (ConfigModuleData moduleData in modules.Values)
				{
					if (moduleData.Properties.ContainsKey(configKey))
					{
						found = true;
						break;
					}
				}

				if (!found && !properties.ContainsKey(configKey))
				{
					// A synthesized attribute named after the key's string form gives the
					// unclaimed setting an editable property.
					var propAttrib = new ConfigPropertyAttribute(configKey.ToString());
					var configProperty = propAttrib.CreateConfigProperty(configKey, null, null);
					if (configProperty != null)
						properties.Add(configKey, configProperty);
				}
			}

			if (properties.Count > 0)
				module_list.Add(new ConfigModule(ConfigModuleAttribute.OtherModuleAttribute, properties.Values));

			return module_list.ToArray();
		}

		/// <summary>
		/// The module is chosen from the type's own ConfigModuleAttribute (searched through bases),
		/// then the assembly's, then the default. A property's own module attribute can still
		/// override it later.
		/// </summary>
		private static void ResolveType(ConfigModuleAttribute asmModuleAttrib, Type type, Dictionary<string, ConfigModuleData> modules)
		{
			var configObjAttrib = FindAttribute<ConfigObjectAttribute>(type);
			if (configObjAttrib != null && !configObjAttrib.Disable)
			{
				var moduleAttrib = FindAttribute<ConfigModuleAttribute>(type);
				if (moduleAttrib == null)
					moduleAttrib = asmModuleAttrib;

				var configCategory = ConfigObjectAttribute.GetDefaultConfigKeyCategory(type);
				ResolveConfigFields(moduleAttrib, configCategory, type, true, false, modules);

				// Type-level ConfigPropertyAttributes are read with inheritance, so a base's
				// declarations repeat for each concrete subclass. Repeats within one module are
				// dropped by key.
				if (!type.IsAbstract)
				{
					// Look for explicitly defined config property attributes
					var explicitPropAttribs = type.GetCustomAttributes(typeof(ConfigPropertyAttribute), true);
					foreach (ConfigPropertyAttribute propAttrib in explicitPropAttribs)
					{
						var configKey = new ConfigKey(configCategory, propAttrib, null);
						var configProp = propAttrib.CreateConfigProperty(configKey, null, null);
						if (configProp != null)
						{
							ConfigModuleData moduleData = null;
							AddResolvedConfigProperty(moduleAttrib, configKey, propAttrib, configProp, ref moduleData, modules);
						}
					}
				}
			}
		}

		/// <summary>
		/// Entered directly, an abstract type yields only its static fields, and a concrete type
		/// yields all fields. The base walk passes ignoreAbstract true, so every base field is
		/// admitted. With abstract Base holding instance field X and concrete Derived, resolving
		/// Base adds Base's statics, while resolving Derived adds Derived's fields and then X.
		/// </summary>
		private static void ResolveConfigFields(ConfigModuleAttribute moduleAttrib, string configCategory, Type type, bool resolveStaticFields, bool ignoreAbstract, Dictionary<string, ConfigModuleData> modules)
		{
			// Support abstract base classes, which don't have Static fields themselves, so the subclass can reach this code.
			ConfigModuleData moduleData = null;
			foreach (var field in type.GetFields(BindingFlags.Instance | BindingFlags.Static | BindingFlags.Public | BindingFlags.NonPublic))
			{
				if ((field.IsStatic && resolveStaticFields) || ignoreAbstract || !type.IsAbstract)
				{
					ConfigPropertyAttribute propAttrib;
					ConfigKey configKey;
					var configProp = ResolveConfigField(configCategory, type, field, out propAttrib, out configKey);
					if (configProp != null)
						AddResolvedConfigProperty(moduleAttrib, configKey, propAttrib, configProp, ref moduleData, modules);
				}
			}

			// Abstract types resolved directly do not recurse; their subclasses reach the shared base
			// fields through their own walk.
			if ((ignoreAbstract || !type.IsAbstract) && type.BaseType != null && type.BaseType != typeof(object))
				ResolveConfigFields(moduleAttrib, configCategory, type.BaseType, false, true, modules);
		}

		/// <summary>
		/// Within a module the first property for a key wins; the same key may still appear in
		/// different modules.
		/// </summary>
		private static void AddResolvedConfigProperty(ConfigModuleAttribute moduleAttrib, ConfigKey configKey, ConfigPropertyAttribute propAttrib, ConfigProperty configProp, ref ConfigModuleData moduleData, Dictionary<string, ConfigModuleData> modules)
		{
			// if the propAttrib exists, check for moduleAttrib on that too!

			if (propAttrib.ModuleAttribute != null)
				moduleAttrib = propAttrib.ModuleAttribute;
			// The cached group is reused only when its name matches the target module
			// case-insensitively.
			if (moduleData != null && !StringComparer.OrdinalIgnoreCase.Equals(moduleData.ModuleName, moduleAttrib.ModuleName))
				moduleData = null;

			// moduleData is cached across calls through ref. A property that moves to another
			// module through its own ModuleAttribute drops the cached entry and looks up its own
			// module.
			if (moduleData == null && !modules.TryGetValue(moduleAttrib.ModuleName, out moduleData))
			{
				moduleData = new ConfigModuleData(moduleAttrib);
				modules.Add(moduleAttrib.ModuleName, moduleData);
			}
			if (!moduleData.Properties.ContainsKey(configKey))
				moduleData.Properties.Add(configKey, configProp);
		}

		/// <summary>
		/// Returns null with a default key for non-config fields and for those with a SourceType.
		/// propAttrib can still be set in that second case.
		/// </summary>
		private static ConfigProperty ResolveConfigField(string configCategory, Type type, FieldInfo field, out ConfigPropertyAttribute propAttrib, out ConfigKey configKey)
		{
			propAttrib = null;
			if (ConfigPropertyAttribute.IsConfigProperty(field, out propAttrib))
			{
				// Filter out the reference config keys for complex types because they will be handled automatically with their config key category.
				if (propAttrib.SourceType == null)
				{
					configKey = new ConfigKey(configCategory, propAttrib, field);
					return propAttrib.CreateConfigProperty(configKey, null, field);
				}
			}
			configKey = default(ConfigKey);
			return null;
		}

		/// <summary>
		/// Ties on SortOrder fall back to String.Compare, which is culture-sensitive and
		/// case-sensitive.
		/// </summary>
		private static int ConfigModuleSortCompare(ConfigModule module1, ConfigModule module2)
		{
			int c = module1.ModuleAttribute.SortOrder.CompareTo(module2.ModuleAttribute.SortOrder);
			if (c == 0)
				return String.Compare(module1.Name, module2.Name);
			return c;
		}

		/// <summary>
		/// Only the first path per simple file name is loaded. Load failures are swallowed, so an
		/// unloadable file just leaves its types out.
		/// </summary>
		private static void LoadAllAssemblies()
		{
			// It should discover all assemblies in the bin even if they did not get referenced and loaded by the app.
			var dicAssemblySimpleToFullPath = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
			foreach (string assemblyFullPath in ServerAssemblyLocator.AssemblyFilePaths)
			{
				string assemblySimpleName = Path.GetFileNameWithoutExtension(assemblyFullPath);
				if (!dicAssemblySimpleToFullPath.ContainsKey(assemblySimpleName))
				{
					dicAssemblySimpleToFullPath.Add(assemblySimpleName, assemblyFullPath);
					try
					{
						Assembly.LoadFrom(assemblyFullPath);
					}
					catch
					{
					}
				}
			}
		}

		#endregion

		#region User Interface Support

		/// <summary>
		/// Stops at the first module that has a change.
		/// </summary>
		public static bool HasChanges(ConfigModule[] modules)
		{
			foreach (var module in modules)
			{
				if (HasChanges(module))
					return true;
			}
			return false;
		}

		/// <summary>
		/// True as soon as any property reports IsChanged.
		/// </summary>
		public static bool HasChanges(ConfigModule module)
		{
			foreach (ConfigProperty prop in module.Properties)
			{
				if (prop.IsChanged)
					return true;
			}
			return false;
		}

		/// <summary>
		/// Every property is written, changed or not, into the cached container, which is created
		/// if none exists. The container is saved once after all writes.
		/// </summary>
		public static void SaveConfiguration(ConfigModule[] modules)
		{
			foreach (var module in modules)
			{
				foreach (ConfigProperty prop in module.Properties)
					prop.SaveToApplicationConfiguration(ApplicationConfiguration);
			}
			ApplicationConfiguration.SaveConfigurations();
		}

		#endregion

		#region Nested type: ConfigModuleData

		/// <summary>
		/// Collects the properties for one module name and keeps the attribute that first created
		/// the group.
		/// </summary>
		private class ConfigModuleData
		{
			public readonly ConfigModuleAttribute ModuleAttribute;
			public readonly Dictionary<ConfigKey, ConfigProperty> Properties = new Dictionary<ConfigKey, ConfigProperty>();

			public ConfigModuleData(ConfigModuleAttribute moduleAttribute)
			{
				ModuleAttribute = moduleAttribute;
			}

			public string ModuleName { get { return ModuleAttribute.ModuleName; } }
		}

		#endregion
	}
}
