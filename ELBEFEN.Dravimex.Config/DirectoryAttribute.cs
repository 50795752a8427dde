namespace ELBEFEN.Dravimex.Config
{
	using System;
	using System.Reflection;
	using System.Web;
	using System.Drawing.Design;
	using System.IO;

	/// <summary>
	/// This ConfigPropertyAttribute derived object provides configuration
	/// of directory path properties.
	/// </summary>
	public class DirectoryAttribute : ConfigPropertyAttribute
	{
		/// <summary>
		/// Initializes a new instance of the <see cref="DirectoryAttribute"/>
		/// class.
		/// </summary>
		public DirectoryAttribute()
		{
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="DirectoryAttribute"/>
		/// class.
		/// </summary>
		/// <param name="configKey">The configuration key associated with the 
		/// property.</param>
		public DirectoryAttribute(string configKey)
			: base(configKey)
		{
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="DirectoryAttribute"/>
		/// class.
		/// </summary>
		/// <param name="category">The configuration category the associated 
		/// property belongs to.</param>
		/// <param name="configKey">The configuration key associated with the 
		/// property.</param>
		public DirectoryAttribute(string category,
			string configKey)
			: base(category, configKey)
		{
		}

		internal override ConfigProperty CreateConfigProperty(ConfigKey configKey, object sourceObject, FieldInfo sourceField)
		{
			return new DirectoryConfigProperty(configKey, this, sourceObject, sourceField);
		}

		/// <summary>
		/// Provides an derived ConfigProperty object used to model string 
		/// properties.
		/// </summary>
		private class DirectoryConfigProperty : StringConfigProperty
		{
			internal DirectoryConfigProperty(ConfigKey configKey,
				ConfigPropertyAttribute attrib, object sourceObject,
				FieldInfo sourceField)
				: base(configKey, attrib, sourceObject, sourceField)
			{
			}

			/// <summary>
			/// Maps the stored text to the path the application sees. Surrounding whitespace is
			/// trimmed in every branch.
			/// </summary>
			protected override string ConvertToApplicationValue(object value)
			{
				// Null, empty or whitespace-only input yields the folder holding Source, e.g.
				// C:\App for C:\App\app.config.
				if ((value == null) || String.IsNullOrEmpty(value.ToString().Trim()))
				{
					return Path.GetDirectoryName(Source);
				}
				else
				{
					string val = value.ToString().Trim();
					// Only a leading period marks a relative path. A bare name such as Logs is
					// returned as is and is not joined to that folder.
					if (val.StartsWith("."))
					{
						// GetFullPath collapses the dot segments, so ..\Logs with Source
						// C:\App\app.config gives C:\Logs.
						return Path.GetFullPath(Path.Combine(Path.GetDirectoryName(Source), val));
					}
					else
					{
						return val;
					}
				}
			}

			protected internal override string DesignerDescription
			{
				get
				{
					// This text states the leading-period rule above, so change both together.
					return AppendDescriptions(base.DesignerDescription,
						"Enter a full or relative path to the desired directory. " +
						"Relative paths must begin with a period (.)");
				}
			}

			protected override bool DesignerUsesConfigValue
			{
				get
				{
					return true;
				}
			}
		}
	}
}
