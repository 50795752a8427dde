using System;
using System.Reflection;

namespace ELBEFEN.Dravimex.Config
{
	/// <summary>
	/// Defines an Enum (enumerated) configuration member property.
	/// </summary>
	public class EnumConfigProperty<T> : GConfigProperty<T>
	{
		#region Constructors
		/// <summary>
		/// Create the instance.
		/// </summary>
		/// <param name="configKey">Configuration key.</param>
		/// <param name="attrib">Configuration property attribute.</param>
		/// <param name="sourceObject">Containing object of "sourceField".</param>
		/// <param name="sourceField">Field information for "source".</param>
		internal EnumConfigProperty(ConfigKey configKey, ConfigPropertyAttribute attrib,
				object sourceObject, FieldInfo sourceField) :
			base(configKey, attrib, sourceObject, sourceField)
		{			
		}
		#endregion

		#region GConfigProperty<T> specialized implementation
		/// <summary>
		/// Converts from configuration file value to application value.
		/// </summary>
		/// <param name="value">Configuration file value.</param>
		/// <returns>Application value. default(T) if "value" is null
		/// or empty string.</returns>
		protected override T ConvertToApplicationValue(object value)
		{
			// A blank setting yields default(T), the enum member with value 0 even if no named
			// member has that value.
			if(value == null || IsEmptyString(value))
				return default(T);

			// Otherwise try to convert...
			if(value is T)
				return (T)value;
			// Parsing ignores case and accepts names, comma-joined flag names such as "Read,
			// Write", or numbers like "3".
			return (T)Enum.Parse(typeof(T), value.ToString(), true);
		}
		#endregion
	}

	/// <summary>
	/// Defines an Enum (enumerated) configuration member property whose enum type is
	/// only known at runtime.
	/// </summary>
	/// <remarks>
	/// We cannot use the GConfigProperty constructs because the value reference will be
	/// "object" for static reference.
	/// </remarks>
	internal class EnumConfigProperty2 : GConfigProperty<object>
	{
		#region Data members
		/// <summary>
		/// Null until the constructor assigns it; conversion returns null while it stays null.
		/// </summary>
		private Type _enumType = null;
		#endregion

		#region Constructors
		/// <summary>
		/// Create the instance.
		/// </summary>
		/// <param name="enumType">Enum type of the property.</param>
		/// <param name="configKey">Configuration key.</param>
		/// <param name="attrib">Configuration property attribute.</param>
		/// <param name="sourceObject">Containing object of "sourceField".</param>
		/// <param name="sourceField">Field information for "source".</param>
		internal EnumConfigProperty2(Type enumType, ConfigKey configKey,
			ConfigPropertyAttribute attrib, object sourceObject,
			FieldInfo sourceField) :
			base(configKey, attrib, sourceObject, sourceField)
		{
			// Every conversion and the designer type depend on this type, so it should be an enum
			// type.
			this._enumType = enumType;
		}
		#endregion

		#region GConfigProperty<T> specialized implementation
		/// <summary>
		/// Converts from configuration file value to application value.
		/// </summary>
		/// <param name="value">Configuration file value.</param>
		/// <returns>Application value. The first enum value if "value" is null
		/// or empty string; null if no enum type is set.</returns>
		protected override object ConvertToApplicationValue(object value)
		{
			// Checked first because every following step needs the enum type.
			if(this._enumType == null)
				return null;

			// A blank setting yields the first value returned by Enum.GetValues, which is ordered
			// by underlying value, not by declaration order.
			if(value == null || IsEmptyString(value))
				return Enum.GetValues(this._enumType).GetValue(0);
			// Only an exact type match passes through; any other type, including another enum, is
			// converted through its text.
			if(value.GetType() == this._enumType)
				return value;
			// Case-insensitive parse of a name, comma-joined flag names, or a number; an unknown
			// name throws ArgumentException.
			return Enum.Parse(this._enumType, value.ToString(), true);
		}

		/// <summary>
		/// Get's the Enum type.
		/// </summary>
		protected internal override Type DesignerPropertyType
		{
			// Lets the configuration editor show the actual enum type instead of object.
			get { return this._enumType; }
		}
		#endregion
	}
}
