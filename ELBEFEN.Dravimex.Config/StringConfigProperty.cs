/*
 * A string setting. Conversion is ToString with null passed through, so text from the grid or the
 * configuration round-trips unchanged.
 */
using System.Reflection;

namespace ELBEFEN.Dravimex.Config {
public class StringConfigProperty : GConfigProperty<string> {

	internal StringConfigProperty(ConfigKey configKey, ConfigPropertyAttribute attrib, object sourceObject, FieldInfo sourceField)
		:base(configKey, attrib, sourceObject, sourceField) {
	}
	
	protected override string ConvertToApplicationValue(object value) {
		if (value == null) return null;

		return value.ToString();
	}
}
} // namespace ELBEFEN.Dravimex.Config
