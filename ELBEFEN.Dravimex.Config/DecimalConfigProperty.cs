using System;
using System.Reflection;

namespace ELBEFEN.Dravimex.Config
{
	/// <summary>
	/// Defines an Decimal configuration member property.
	/// </summary>
	public class DecimalConfigProperty : GConfigProperty<decimal>
	{
		#region Constructors
		/// <summary>
		/// Create the instance.
		/// </summary>
		/// <param name="configKey">Configuration key.</param>
		/// <param name="attrib">Configuration property attribute.</param>
		/// <param name="sourceObject">Containing object of "sourceField".</param>
		/// <param name="sourceField">Field information for "source".</param>
		internal DecimalConfigProperty(ConfigKey configKey, ConfigPropertyAttribute attrib,
				object sourceObject, FieldInfo sourceField) :
			base(configKey, attrib, sourceObject, sourceField)
		{			
		}
		#endregion

		#region GConfigProperty<decimal> specialized implementation
		/// <summary>
		/// Converts from configuration file value to application value.
		/// </summary>
		/// <param name="value">Configuration file value.</param>
		/// <returns>Application value. 0.0 if "value" is null
		/// or empty string.</returns>
		protected override decimal ConvertToApplicationValue(object value)
		{
			// A blank setting yields zero; the double literal is cast, so the result is an exact
			// decimal zero.
			if(value == null || IsEmptyString(value))
				return (Decimal)0.0;

			// Otherwise try to convert...
			if(value is decimal)
				return (decimal)value;
			// Parsing uses the current culture, so "1,5" and "1.5" read differently depending on
			// the machine's locale.
			if(value is string)
				return Convert.ToDecimal((string)value);
			// Non-string values go through IConvertible; a double outside decimal range throws
			// OverflowException.
			return Convert.ToDecimal(value);
		}
		#endregion
	}
}
