/*
 * A typed base for settings. Subclasses supply ConvertToApplicationValue, which resolves both
 * config text and defaults into T, and the grid shows T as the property type. Designer input is
 * converted first. In config-value mode the conversion only validates and the raw input is stored;
 * otherwise the converted value's text is stored.
 */
using System;
using System.Reflection;

namespace ELBEFEN.Dravimex.Config {
public abstract class GConfigProperty<T> : ConfigProperty {

	internal GConfigProperty(ConfigKey configKey, ConfigPropertyAttribute attrib, object sourceObject, FieldInfo sourceField)
		: base(configKey, attrib, sourceObject, sourceField) {
	}

	protected abstract T ConvertToApplicationValue(object value);

	protected override object ResolveApplicationValue(object configValue) {
		return ConvertToApplicationValue(configValue);
	}

	protected bool IsEmptyString(object value) {
		return (value is string) && (((string)value).Length == 0);
	}

	protected internal override void SetDesignerValue(object value) {
		if (DesignerUsesConfigValue) {
			// check if supports config format
			if (value != null)
				ConvertToApplicationValue(value);

			base.SetDesignerValue(value);

		}
		else {
			if (value == null) {
				base.SetDesignerValue(null);
				return;
			}

			base.SetDesignerValue(ConvertToApplicationValue(value));
		}
	}

	protected internal override Type DesignerPropertyType {
		get { return typeof(T);	}
	}
}
} // namespace ELBEFEN.Dravimex.Config
