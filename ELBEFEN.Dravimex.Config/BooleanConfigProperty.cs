using System;
using System.Reflection;

namespace ELBEFEN.Dravimex.Config
{
	/// <summary>
	/// Defines a Boolean configuration member property.
	/// </summary>
	public class BooleanConfigProperty : GConfigProperty<bool>
	{
		#region Constructors
		/// <summary>
		/// Create the instance.
		/// </summary>
		/// <param name="configKey">Configuration key.</param>
		/// <param name="attrib">Configuration property attribute.</param>
		/// <param name="sourceObject">Containing object of "sourceField".</param>
		/// <param name="sourceField">Field information for "source".</param>
		internal BooleanConfigProperty(ConfigKey configKey, ConfigPropertyAttribute attrib,
				object sourceObject, FieldInfo sourceField) :
			base(configKey, attrib, sourceObject, sourceField)
		{			
		}
		#endregion

		#region GConfigProperty<boolean> specialized implementation
		/// <summary>
		/// Converts from configuration file value to application value.
		/// </summary>
		/// <param name="value">Configuration file value.</param>
		/// <returns>Application value. "false" if "value" is null
		/// or empty string.</returns>
		protected override bool ConvertToApplicationValue(object value)
		{
			// A blank setting reads as false, so an unset flag is off.
			if(value == null || IsEmptyString(value))
				return false;

			// Otherwise try to convert...
			if(value is bool)
				return (bool)value;
			// Only "True" or "False" in any case, with surrounding spaces, are accepted; "1",
			// "yes" or "on" throw FormatException.
			if(value is string)
				return Convert.ToBoolean((string)value);
			// Numeric values convert as nonzero meaning true, so 0 is false and 5 is true.
			return Convert.ToBoolean(value);
		}
		#endregion
	}
}
