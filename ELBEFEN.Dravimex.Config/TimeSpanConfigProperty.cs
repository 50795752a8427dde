using System;
using System.Reflection;

namespace ELBEFEN.Dravimex.Config
{
	/// <summary>
	/// Defines a TimeSpan configuration member property.
	/// </summary>
	public class TimeSpanConfigProperty : GConfigProperty<TimeSpan>
	{
		#region Constructors
		/// <summary>
		/// Create the instance.
		/// </summary>
		/// <param name="configKey">Configuration key.</param>
		/// <param name="attrib">Configuration property attribute.</param>
		/// <param name="sourceObject">Containing object of "sourceField".</param>
		/// <param name="sourceField">Field information for "source".</param>
		internal TimeSpanConfigProperty(ConfigKey configKey, ConfigPropertyAttribute attrib,
				object sourceObject, FieldInfo sourceField) :
			base(configKey, attrib, sourceObject, sourceField)
		{			
		}
		#endregion

		#region GConfigProperty<TimeSpan> specialized implementation
		/// <summary>
		/// Converts from configuration file value to application value.
		/// </summary>
		/// <param name="value">Configuration file value.</param>
		/// <returns>Application value. TimeSpan.Zero if "value" is null
		/// or empty string.</returns>
		protected override TimeSpan ConvertToApplicationValue(object value)
		{
			// A blank setting yields a zero-length span.
			if(value == null || IsEmptyString(value))
				return TimeSpan.Zero;

			// Otherwise try to convert...
			if(value is TimeSpan)
				return (TimeSpan)value;
			// Any other type is formatted and parsed, so "1.02:03:04" gives 1 day 2 hours 3
			// minutes 4 seconds; unparsable text throws FormatException.
			return TimeSpan.Parse(value.ToString());
		}
		#endregion
	}
}
