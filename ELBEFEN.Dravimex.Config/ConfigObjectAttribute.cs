using System;

namespace ELBEFEN.Dravimex.Config
{
	/// <summary>
	/// Marks a class whose fields are loaded from configuration, optionally giving the default config key category
	/// and allowing configuration loading to be disabled.
	/// </summary>
	[AttributeUsage(AttributeTargets.Class, AllowMultiple = false, Inherited = true)]
	public class ConfigObjectAttribute : Attribute
	{
		private string _defaultConfigKeyCategory;
		private bool _disable;

		/// <summary>
		/// Walks the class and its base classes. The nearest non-empty category wins, so an empty
		/// string on a subclass falls back to the base value. Returns null when no class has one.
		/// </summary>
		public static string GetDefaultConfigKeyCategory(Type type)
		{
			// Must load attributes from final class and base classes
			return ConfigManager.GetAttributeValue<ConfigObjectAttribute, string>(type, FindDefaultConfigKeyCategory, null);
		}

		private static bool FindDefaultConfigKeyCategory(ConfigObjectAttribute attrib, out string value)
		{
			value = attrib.DefaultConfigKeyCategory;
			return !String.IsNullOrEmpty(value);
		}

		public ConfigObjectAttribute() : this(null)
		{
		}

		public ConfigObjectAttribute(string defaultConfigKeyCategory)
		{
			_defaultConfigKeyCategory = defaultConfigKeyCategory;
		}

		public string DefaultConfigKeyCategory
		{
			get { return _defaultConfigKeyCategory; }
		}

		/// <summary>
		/// When set, the class is skipped by both loading and UI resolution.
		/// </summary>
		public bool Disable
		{
			get { return _disable; }
			set { _disable = value; }
		}
	}
}
