/*
 * Declares a configuration setting on a field, class or assembly. It carries the category, display
 * name, explicit key, default, description, required flag and an optional module. Its
 * CreateConfigProperty turns the attribute plus a resolved key into a ConfigProperty, either
 * through the type-based factory or as a proxy over a property loaded from SourceType.
 */
using System;
using System.Reflection;

namespace ELBEFEN.Dravimex.Config {
[AttributeUsage(AttributeTargets.Field | AttributeTargets.Class | AttributeTargets.Assembly, AllowMultiple=true, Inherited=true)]
public class ConfigPropertyAttribute : Attribute {
	private string _category;
	private ConfigModuleAttribute _moduleAttrib;
	private string _explicitConfigKey;
	private string _propertyName;
	private object _defaultValue;
	private bool _required;
	private string _description;
	private Type _sourceType;

	internal static bool IsConfigProperty(FieldInfo field, out ConfigPropertyAttribute attrib) {
		// Inherited attributes are included. When several are present, only the first one returned
		// is used.
		object[] attribs = field.GetCustomAttributes(typeof(ConfigPropertyAttribute), true);
		if (attribs != null && attribs.Length > 0) {
			attrib = (ConfigPropertyAttribute)attribs[0];
			return true;
		}

		attrib = null;
		return false;
	}

	public ConfigPropertyAttribute()
		: this(null) {
	}

	public ConfigPropertyAttribute(string propertyName)
		: this(null, propertyName) {
	}

	public ConfigPropertyAttribute(string category, string propertyName) {
		_category = category;
		_propertyName = propertyName;
	}

	public string Category {
		get { return _category; }
		set { _category = value; }
	}

	public string ExplicitConfigKey {
		get { return _explicitConfigKey; }
		set { _explicitConfigKey = value; }
	}

	public string PropertyName {
		get { return _propertyName; }
		set { _propertyName = value; }
	}

	public object DefaultValue {
		get { return _defaultValue; }
		set { _defaultValue = value; }
	}

	internal ConfigModuleAttribute ModuleAttribute {
		get { return _moduleAttrib; }
	}
	public string ModuleName {
		// Returns null when no module was named, unlike ConfigModuleAttribute.ModuleName, which
		// maps a missing name to "(General)".
		get { return (_moduleAttrib == null ? null : _moduleAttrib.ModuleName); }
		set {
			// An empty name drops the module. A non-empty name creates a module owned by this
			// attribute or renames the existing one.
			if (string.IsNullOrEmpty(value)) {
				_moduleAttrib = null;
			}
			else {
				if (_moduleAttrib == null) _moduleAttrib = new ConfigModuleAttribute(value);
				else _moduleAttrib.InternalModuleName = value;
			}
		}
	}
	public int ModuleSortOrder {
		get { return (_moduleAttrib == null ? 0 : _moduleAttrib.SortOrder); }
		set {
			// Setting a sort order before any module name creates a "(General)" module to hold it,
			// while the getter reports 0 when there is no module.
			if (_moduleAttrib == null) _moduleAttrib = new ConfigModuleAttribute(ConfigModuleAttribute.DefaultModuleName);
			_moduleAttrib.SortOrder = value;
		}
	}

	internal Type SourceType {
		get { return _sourceType; }
	}

	internal virtual ConfigProperty CreateConfigProperty(ConfigKey configKey, object sourceObject, FieldInfo sourceField) {
		// Without a source type, the factory chooses by field type. Otherwise the property loaded
		// for SourceType and this key is wrapped in a proxy bound to the given field.
		if (SourceType == null) {
			return ConfigProperty.CreateConfigProperty(configKey, this, sourceObject, sourceField);
		}
		else {
			return new ConfigProperty(ConfigManager.LoadConfigProperty(SourceType, configKey), sourceField);
		}
	}

	public string Description {
		get { return _description; }
		set { _description = value; }
	}

	public bool Required {
		get { return _required; }
		set { _required = value; }
	}
}
} // namespace ELBEFEN.Dravimex.Config
