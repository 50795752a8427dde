namespace ELBEFEN.Dravimex.Config
{
	using System.Reflection;
	using System.Web;
	using System.Windows.Forms.Design;
	using System.Drawing.Design;

	/// <summary>
	/// This ConfigPropertyAttribute derived object provides configuration
	/// of connection string properties.
	/// </summary>
	public class ConnectionStringAttribute : ConfigPropertyAttribute
	{
		/// <summary>
		/// Initializes a new instance of the <see cref="ConnectionStringAttribute"/>
		/// class.
		/// </summary>
		public ConnectionStringAttribute()
		{
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="ConnectionStringAttribute"/>
		/// class.
		/// </summary>
		/// <param name="configKey">The configuration key associated with the 
		/// property.</param>
		public ConnectionStringAttribute(string configKey)
			: base(configKey)
		{
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="ConnectionStringAttribute"/>
		/// class.
		/// </summary>
		/// <param name="category">The configuration category the associated 
		/// property belongs to.</param>
		/// <param name="configKey">The configuration key associated with the 
		/// property.</param>
		public ConnectionStringAttribute(string category,
			string configKey)
			: base(category, configKey)
		{
		}

		/// <summary>
		/// Called for the field this attribute marks. Returning the connection string property type
		/// is what ties this attribute to its behaviour.
		/// </summary>
		internal override ConfigProperty CreateConfigProperty(ConfigKey configKey, object sourceObject, FieldInfo sourceField)
		{
			return new ConnectionStringConfigProperty(configKey, this, sourceObject, sourceField);
		}

		/// <summary>
		/// Provides an derived ConfigProperty object used to model string 
		/// properties.
		/// </summary>
		private class ConnectionStringConfigProperty : StringConfigProperty
		{
			/// <summary>
			/// Adds no overrides, so stored values convert and show in the editor exactly as for a
			/// plain StringConfigProperty.
			/// </summary>
			internal ConnectionStringConfigProperty(ConfigKey configKey,
				ConfigPropertyAttribute attrib, object sourceObject,
				FieldInfo sourceField)
				: base(configKey, attrib, sourceObject, sourceField)
			{
			}
		}
	}
}
