using System;
using System.Reflection;

namespace ELBEFEN.Dravimex.Config
{
	/// <summary>
	/// Defines an Int32 configuration member property.
	/// </summary>
	public class Int32ConfigProperty : GConfigProperty<int>
	{
		#region Constructors
		/// <summary>
		/// Create the instance.
		/// </summary>
		/// <param name="configKey">Configuration key.</param>
		/// <param name="attrib">Configuration property attribute.</param>
		/// <param name="sourceObject">Containing object of "sourceField".</param>
		/// <param name="sourceField">Field information for "source".</param>
		internal Int32ConfigProperty(ConfigKey configKey, ConfigPropertyAttribute attrib,
				object sourceObject, FieldInfo sourceField) :
			base(configKey, attrib, sourceObject, sourceField)
		{			
		}
		#endregion

		#region GConfigProperty<int> specialized implementation
		/// <summary>
		/// Converts from configuration file value to application value.
		/// </summary>
		/// <param name="value">Configuration file value.</param>
		/// <returns>Application value. 0 if "value" is null
		/// or empty string.</returns>
		protected override int ConvertToApplicationValue(object value)
		{
			// A blank setting yields 0 rather than throwing, so an unset key reads as zero.
			if(value == null || IsEmptyString(value))
				return 0;

			// Otherwise try to convert...
			if(value is int)
				return (int)value;
			// Int32.Parse throws OverflowException beyond 2147483647, so a value valid for an
			// Int64 setting can fail here.
			if(value is string)
				return Int32.Parse((string)value);
			// Other numeric types are converted with rounding to even, so 3.5 becomes 4 and 2.5
			// becomes 2.
			return Convert.ToInt32(value);
		}
		#endregion
	}
}
