using System;
using System.Reflection;

namespace ELBEFEN.Dravimex.Config
{
	/// <summary>
	/// Defines an DateTime configuration member property.
	/// </summary>
	public class DateTimeConfigProperty : GConfigProperty<DateTime>
	{
		#region Constructors
		/// <summary>
		/// Create the instance.
		/// </summary>
		/// <param name="configKey">Configuration key.</param>
		/// <param name="attrib">Configuration property attribute.</param>
		/// <param name="sourceObject">Containing object of "sourceField".</param>
		/// <param name="sourceField">Field information for "source".</param>
		internal DateTimeConfigProperty(ConfigKey configKey, ConfigPropertyAttribute attrib,
				object sourceObject, FieldInfo sourceField) :
			base(configKey, attrib, sourceObject, sourceField)
		{			
		}
		#endregion

		#region GConfigProperty<DateTime> specialized implementation
		/// <summary>
		/// Converts from configuration file value to application value.
		/// </summary>
		/// <param name="value">Configuration file value.</param>
		/// <returns>Application value. DateTime.MinValue if "value" is null
		/// or empty string.</returns>
		protected override DateTime ConvertToApplicationValue(object value)
		{
			// A blank setting yields DateTime.MinValue, which callers can test to detect an unset
			// date.
			if(value == null || IsEmptyString(value))
				return DateTime.MinValue;

			// Otherwise try to convert...
			if(value is DateTime)
				return (DateTime)value;
			// Parsing follows the current culture, so "03/04/2020" is March 4 or April 3 depending
			// on the locale.
			if(value is string)
				return Convert.ToDateTime((string)value);
			// Non-string values must implement IConvertible with a date conversion, otherwise
			// InvalidCastException is thrown.
			return Convert.ToDateTime(value);
		}

		/// <summary>
		/// Defines the type to use when editing this property using the Configuration
		/// Editor.
		/// </summary>
		protected internal override Type DesignerUITypeEditor
		{
			// Picks the date editor used for this property in the configuration editor.
			get { return typeof(System.ComponentModel.Design.DateTimeEditor); }
		}
		#endregion
	}
}
