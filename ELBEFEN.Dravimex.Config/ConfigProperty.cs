/*
 * Represents one configuration setting. It holds the setting's text from the application
 * configuration's key/value element, a default taken from its attribute, and optionally a field on
 * a source object that receives the resolved value. An instance is either standalone, reading its
 * element when it is constructed, or a proxy that wraps another ConfigProperty, in which case most
 * reads delegate to the wrapped instance. A factory picks a typed subclass from the field's type.
 * Designer members feed ConfigPropertyDescriptor, UpdateApplicationSource pushes values into the
 * field, and SaveToApplicationConfiguration writes the text back into AppSettings.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing.Design;
using System.Web;
using System.Windows.Forms;
using System.Text;
using System.Configuration;
using System.Reflection;

namespace ELBEFEN.Dravimex.Config {
public class ConfigProperty {
	private object _defaultValue;
	private ConfigKey _configKey;
	private ConfigPropertyAttribute _sourceAttribute;
	private string _textValue;
	private KeyValueConfigurationElement _configElem;
	private ConfigProperty _sourceProperty;
	private object _sourceObject;
	private FieldInfo _sourceField;

	/// <summary>
	/// Without a field, the base class is used. Otherwise exact known types and their nullable
	/// forms are checked first, then Type, then any other ConfigProperty subclass, then enums. Null
	/// is returned for unsupported field types.
	/// </summary>
	internal static ConfigProperty CreateConfigProperty(ConfigKey configKey, ConfigPropertyAttribute attrib, object sourceObject, FieldInfo sourceField) {
		if (sourceField == null)
			return new ConfigProperty(configKey, attrib, sourceObject, sourceField);

		Type fieldType = sourceField.FieldType;
		if (fieldType == typeof(ConfigProperty))
			return new ConfigProperty(configKey, attrib, sourceObject, sourceField);
		if (fieldType == typeof(string) || fieldType == typeof(StringConfigProperty))
			return new StringConfigProperty(configKey, attrib, sourceObject, sourceField);
		// Plain and nullable forms map to the same subclass; for example, fields of type int, int?
		// or Int32ConfigProperty all give an Int32ConfigProperty.
		if (fieldType == typeof(int) || fieldType == typeof(int?) || fieldType == typeof(Int32ConfigProperty))
			return new Int32ConfigProperty(configKey, attrib, sourceObject, sourceField);
		if (fieldType == typeof(long) || fieldType == typeof(long?) || fieldType == typeof(Int64ConfigProperty))
			return new Int64ConfigProperty(configKey, attrib, sourceObject, sourceField);
		if (fieldType == typeof(decimal) || fieldType == typeof(decimal?) || fieldType == typeof(DecimalConfigProperty))
			return new DecimalConfigProperty(configKey, attrib, sourceObject, sourceField);
		if (fieldType == typeof(bool) || fieldType == typeof(bool?) || fieldType == typeof(BooleanConfigProperty))
			return new BooleanConfigProperty(configKey, attrib, sourceObject, sourceField);
		if (fieldType == typeof(DateTime) || fieldType == typeof(DateTime?) || fieldType == typeof(DateTimeConfigProperty))
			return new DateTimeConfigProperty(configKey, attrib, sourceObject, sourceField);
		if (fieldType == typeof(TimeSpan) || fieldType == typeof(TimeSpan?) || fieldType == typeof(TimeSpanConfigProperty))
			return new TimeSpanConfigProperty(configKey, attrib, sourceObject, sourceField);

		if (fieldType == typeof(Type)) {
			return new SystemTypeAttribute.SystemTypeConfigProperty(configKey, attrib, sourceObject, sourceField);
		}

		// Other derived types are built by reflection, using a constructor, public or not, that
		// matches the four-parameter signature. Types without one produce null.
		if (typeof(ConfigProperty).IsAssignableFrom(fieldType)) {
			// create an instance from the attribute

			ConstructorInfo ctorInfo = fieldType.GetConstructor(
				BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic,
				null,
				new Type[] { typeof(ConfigKey), typeof(ConfigPropertyAttribute), typeof(object), typeof(FieldInfo) },
				null);
			if (ctorInfo == null)
				return null;

			return (ConfigProperty)ctorInfo.Invoke(new object[] { configKey, attrib, sourceObject, sourceField });
		}

		if (fieldType.IsEnum) {
			return new EnumConfigProperty2(fieldType, configKey, attrib, sourceObject, sourceField);
		}

		return null;
	}

	private ConfigProperty(ConfigKey configKey, ConfigPropertyAttribute attrib) {
		_configKey = configKey;
		_sourceAttribute = attrib;
		// The element is read once, here, so ConfigValue reflects the configuration as it stood at
		// construction time. The attribute must be non-null, because its DefaultValue is read on
		// the next line.
		_configElem = ApplicationConfiguration.GetConfigElement(_configKey);
		if (_configElem != null)
			ConfigValue = _configElem.Value;
		_defaultValue = attrib.DefaultValue;
	}

	internal ConfigProperty(ConfigKey configKey, ConfigPropertyAttribute attrib, object sourceObject, FieldInfo sourceField)
		: this(configKey, attrib) {
		_sourceObject = sourceObject;
		_sourceField = sourceField;
	}

	/// <summary>
	/// Proxy constructor. It copies the key, the attribute and the current text from the wrapped
	/// property. _sourceObject and _configElem stay unset, so element and container lookups go
	/// through the wrapped instance.
	/// </summary>
	internal ConfigProperty(ConfigProperty configProperty, FieldInfo sourceField) {
		_sourceProperty = configProperty;
		_configKey = _sourceProperty._configKey;
		_sourceAttribute = _sourceProperty._sourceAttribute;
		_sourceField = sourceField;
		_textValue = _sourceProperty.ConfigValue;
	}


	public ConfigKey ConfigKey {
		get { return _configKey; }
	}

	public ConfigPropertyAttribute SourceAttribute {
		get { return _sourceAttribute; }
	}

	internal ConfigContainer ApplicationConfiguration {
		get {
			if (_sourceProperty == null)
				return ConfigManager.ApplicationConfiguration;
			else
				return _sourceProperty.ApplicationConfiguration;
		}
	}

	protected internal KeyValueConfigurationElement ConfigElement {
		get {
			if (_sourceProperty == null)
				return _configElem;
			else
				return _sourceProperty.ConfigElement;
		}
	}

	/// <summary>
	/// Gives the source the element was loaded from, or the container's default source when the key
	/// is absent.
	/// </summary>
	protected internal string Source {
		get {
			if (_sourceProperty == null) {
				if (ConfigElement == null)
					return ApplicationConfiguration.DefaultConfigurationSource;
				else
					return ConfigElement.ElementInformation.Source;
			}
			else {
				return _sourceProperty.Source;
			}
		}
	}

	/// <summary>
	/// A value counts as set whenever the text is non-null; an empty string is set.
	/// </summary>
	public virtual bool IsValueSet {
		get {
			if (_sourceProperty == null)
				return ConfigValue != null;
			else
				return _sourceProperty.IsValueSet;
		}
	}

	protected internal virtual bool IsDefaultValueSet {
		get {
			if (_sourceProperty == null)
				return _defaultValue != null;
			else
				return _sourceProperty.IsDefaultValueSet;
		}
	}

	/// <summary>
	/// Precedence is explicit text, then default. With neither, for example no element and a null
	/// DefaultValue, it throws InvalidOperationException, so callers check IsValueSet or
	/// IsDefaultValueSet first.
	/// </summary>
	public virtual object GetApplicationValue() {
		if (_sourceProperty == null) {
			if (IsValueSet)
				return ResolveApplicationValue(ConfigValue);
			else if (IsDefaultValueSet)
				return GetDefaultApplicationValue();
			else
				throw new InvalidOperationException();
		}
		else
			return _sourceProperty.GetApplicationValue();
	}

	protected virtual object GetDefaultApplicationValue() {
		if (_sourceProperty == null) {
			// A default that is itself a ConfigProperty is resolved through that property's own
			// value, so defaults can chain.
			if (DefaultValue is ConfigProperty)
				return ((ConfigProperty)DefaultValue).GetApplicationValue();
			else
				return ResolveApplicationValue(DefaultValue);
		}
		else
			return _sourceProperty.GetDefaultApplicationValue();
	}

	protected internal virtual bool IsChanged {
		get {
			if (_sourceProperty == null) {
				// True when text exists but no element does, when the text differs from the
				// element, or when the text was cleared while an element exists. For example,
				// element "5" with text "5" gives false, and element "5" with null text gives
				// true.
				if (IsValueSet) {
					if (ConfigElement == null)
						return true;
					else if (ConfigElement.Value != ConfigValue)
						return true;
				}
				else if (ConfigElement != null)
					return true;

				return false;
			}
			else
				return _sourceProperty.IsChanged;
		}
	}

	protected virtual object ResolveApplicationValue(object configValue) {
		if (_sourceProperty == null)
			return configValue;
		else
			return _sourceProperty.ResolveApplicationValue(configValue);
	}

	/// <summary>
	/// On a proxy, the setter stores the text locally while the getter reads the wrapped property.
	/// A designer edit therefore becomes visible only after UpdateApplicationSource copies
	/// _textValue into the wrapped instance.
	/// </summary>
	protected virtual string ConfigValue {
		get {
			if (_sourceProperty == null)
				return _textValue;
			else
				return _sourceProperty.ConfigValue;
		}
		set {
			_textValue = value;
		}
	}

	protected object DefaultValue {
		get {
			if (_sourceProperty == null)
				return _defaultValue;
			else
				return _sourceProperty.DefaultValue;
		}
	}

	protected virtual bool IsSourceFieldThisInstance {
		get {
			// True when the field's declared type equals this object's runtime type, meaning the
			// field holds the property object itself.
			return _sourceField != null && _sourceField.FieldType == this.GetType();
		}
	}

	protected virtual bool IsSourceFieldNullable {
		get {
			if (_sourceField == null)
				return false;

			Type ftype = _sourceField.FieldType;
			return ftype.IsGenericType && ftype.GetGenericTypeDefinition() == typeof(Nullable<>);
		}
	}

	protected internal virtual void UpdateApplicationSource() {
		// Three cases: a field holding this object receives the object; a proxy passes its text to
		// the wrapped property; a value field receives the resolved value.
		if (IsSourceFieldThisInstance) {
			_sourceField.SetValue(_sourceObject, this);

		}
		else if (_sourceProperty != null) {
			_sourceProperty.ConfigValue = _textValue;
		}
		else if (_sourceField != null) {
			if (IsSourceFieldNullable) {
				// Nullable fields are set to null when there is no explicit text, even if a
				// default exists.
				if (IsValueSet)
					_sourceField.SetValue(_sourceObject, GetApplicationValue());
				else
					_sourceField.SetValue(_sourceObject, null);
			}
			else {
				// Non-nullable fields are left untouched when there is neither a value nor a
				// default, because GetApplicationValue would throw.
				if (IsValueSet || IsDefaultValueSet)
					_sourceField.SetValue(_sourceObject, GetApplicationValue());
			}
		}
	}

	internal virtual void SaveToApplicationConfiguration(ConfigContainer appConfiguration) {
		// Only standalone instances can save, since a proxy has no element of its own.
		if (_sourceProperty != null) throw new InvalidOperationException();

		// The AppSettings of the returned configuration are changed here but not saved; persisting
		// them is left to the caller.
		Configuration sconfig = appConfiguration.GetSourceConfiguration(ConfigKey);

		if (IsValueSet) {
			_configElem = sconfig.AppSettings.Settings[ConfigKey.ToString()];
			if (_configElem == null) {
				_configElem = new KeyValueConfigurationElement(ConfigKey.ToString(), ConfigValue);
				sconfig.AppSettings.Settings.Add(_configElem);
			}
			else
				_configElem.Value = ConfigValue;
		}
		else {
			// Clearing the value removes the key and forgets the element, so IsChanged afterwards
			// compares against no element.
			if (sconfig.AppSettings.Settings[ConfigKey.ToString()] != null)
				sconfig.AppSettings.Settings.Remove(ConfigKey.ToString());
			_configElem = null;
		}
	}


	protected internal virtual string PropertyName {
		get {
			// A non-empty attribute name takes precedence; otherwise the bare key is used.
			if (_sourceAttribute != null && !string.IsNullOrEmpty(_sourceAttribute.PropertyName))
				return _sourceAttribute.PropertyName;
			return _configKey.Key;
		}
	}

	protected internal virtual string Category {
		get {
			if (_sourceAttribute != null && !string.IsNullOrEmpty(_sourceAttribute.Category))
				return _sourceAttribute.Category;
			return _configKey.Category;
		}
	}

	protected internal virtual Type DesignerPropertyType {
		get {
			return typeof(string);
		}
	}

	protected internal virtual void ResetDesignerValue() {
		ConfigValue = null;
	}

	protected virtual bool DesignerUsesConfigValue {
		get { return false; }
	}

	protected internal virtual object GetDesignerValue() {
		if (DesignerUsesConfigValue) {
			if (IsValueSet)
				return ConfigValue;
			else if (IsDefaultValueSet)
				return DefaultValue;
			else
				return null;
		}
		else {
			// When DesignerUsesConfigValue is false, which is the base behaviour, the grid shows
			// the resolved application value, including a resolved default.
			if (IsValueSet || IsDefaultValueSet)
				return GetApplicationValue();
			else
				return null;
		}
	}

	protected internal virtual void SetDesignerValue(object value) {
		// The grid value is stored as its ToString text, and null clears the setting.
		if (value == null)
			ConfigValue = null;
		else
			ConfigValue = value.ToString();
	}

	protected internal virtual string DesignerDescription {
		get {
			StringBuilder descr = new StringBuilder();
			// The field's DescriptionAttribute text comes first and the attribute's own
			// Description second, each ending with a newline.
			if (_sourceField != null) {
				DescriptionAttribute descrAttrib = ConfigManager.FindAttribute<DescriptionAttribute>(_sourceField);
				if (descrAttrib != null && !string.IsNullOrEmpty(descrAttrib.Description)) {
					descr.AppendLine(descrAttrib.Description);
				}
			}
			if (_sourceAttribute != null && !string.IsNullOrEmpty(_sourceAttribute.Description)) {
				descr.AppendLine(_sourceAttribute.Description);
			}
			return descr.ToString();
		}
	}

	internal string AppendDescriptions(string descr1, string descr2) {
		return AppendDescriptions(descr1, descr2, Environment.NewLine);
	}
	/// <summary>
	/// Empty parts are dropped, and the separator is not doubled. For example, ("a", "b", ", ") and
	/// ("a, ", "b", ", ") both give "a, b".
	/// </summary>
	internal string AppendDescriptions(string descr1, string descr2, string separator) {
		if (string.IsNullOrEmpty(descr1)) return descr2;
		if (string.IsNullOrEmpty(descr2)) return descr1;
		if (descr1.EndsWith(separator))
			return descr1 + descr2;
		else
			return descr1 + separator + descr2;
	}

	protected internal virtual Type DesignerUITypeEditor {
		get { return null; }
	}

	protected internal virtual UITypeEditor GetDesignerEditor() {
		return null;
	}

	/// <summary>
	/// Subclasses can override this to return a specialised descriptor.
	/// </summary>
	protected internal virtual ELBEFEN.Dravimex.Config.ComponentModel.ConfigPropertyDescriptor CreatePropertyDescriptor() {
		return new ELBEFEN.Dravimex.Config.ComponentModel.ConfigPropertyDescriptor(this);
	}

	/// <summary>
	/// Reads the attribute directly with no null check, so the attribute must be present.
	/// </summary>
	protected internal virtual bool Required { get { return _sourceAttribute.Required; } }
}

} // namespace ELBEFEN.Dravimex.Config
