using System;
using System.Reflection;

namespace ELBEFEN.Dravimex.Config
{
	/// <summary>
	/// Defines an Int64 configuration member property.
	/// </summary>
	public class Int64ConfigProperty : GConfigProperty<long>
	{
		#region Constructors
		/// <summary>
		/// Create the instance.
		/// </summary>
		/// <param name="configKey">Configuration key.</param>
		/// <param name="attrib">Configuration property attribute.</param>
		/// <param name="sourceObject">Containing object of "sourceField".</param>
		/// <param name="sourceField">Field information for "source".</param>
		internal Int64ConfigProperty(ConfigKey configKey, ConfigPropertyAttribute attrib,
				object sourceObject, FieldInfo sourceField) :
			base(configKey, attrib, sourceObject, sourceField)
		{			
		}
		#endregion

		#region GConfigProperty<long> specialized implementation
		/// <summary>
		/// Converts from configuration file value to application value.
		/// </summary>
		/// <param name="value">Configuration file value.</param>
		/// <returns>Application value. "0L" if "value" is null
		/// or empty string.</returns>
		protected override long ConvertToApplicationValue(object value)
		{
			// A blank setting yields 0 rather than throwing, so an unset key reads as zero.
			if(value == null || IsEmptyString(value))
				return 0L;

			// Otherwise try to convert...
			if(value is long)
				return (long)value;
			// Int64.Parse uses the current culture and throws FormatException on text like "12.5"
			// and OverflowException past Int64 range.
			if(value is string)
				return Int64.Parse((string)value);
			// Other numeric types are converted; a double such as 2.5 is rounded to even, giving
			// 2.
			return Convert.ToInt64(value);
		}
		#endregion
	}
}
