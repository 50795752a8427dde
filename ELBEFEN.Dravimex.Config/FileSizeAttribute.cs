/*
 * Marks a configuration field as a file size held as a 64-bit byte count, and hands the parsing of
 * its text to ConfigFileSizeParser.ParseSize. The designer edits the value as a string, so entries
 * with units such as "5 MB" can be typed and are turned into bytes on conversion.
 */
using System;
using System.Reflection;

namespace ELBEFEN.Dravimex.Config
{
    public class FileSizeAttribute : ConfigPropertyAttribute
    {
        public FileSizeAttribute()
            : base()
        {
            // Intentially Empty
        }

        public FileSizeAttribute(string configKey)
            : base(configKey)
        {
            // Intentially Empty
        }

        public FileSizeAttribute(string category, string configKey)
            : base(category, configKey)
        {
            // Intentially Empty
        }

        #region [ Inherited Methods ]

        internal override ConfigProperty CreateConfigProperty(ConfigKey configKey, object sourceObject, FieldInfo sourceField)
        {
            return new FileSizeConfigProperty(configKey, this, sourceObject, sourceField);
        }

        #endregion

        #region [ Nested Classes ]

        private class FileSizeConfigProperty : Int64ConfigProperty
        {
            internal FileSizeConfigProperty(ConfigKey configKey, ConfigPropertyAttribute attrib, object sourceObject, FieldInfo sourceField)
                : base(configKey, attrib, sourceObject, sourceField)
            {
                //Intentially Empty.
            }

            protected override long ConvertToApplicationValue(object value)
            {
                // Every raw value, including null or blank ones, goes to ParseSize; what those
                // yield and which unit spellings are accepted is decided there.
                return ConfigFileSizeParser.ParseSize(value);
            }

            /// <summary>
            /// Shown as a string rather than a number so that unit-qualified text can be entered
            /// without the grid rejecting it.
            /// </summary>
            protected internal override Type DesignerPropertyType
            {
                get
                {
                    return typeof(string);
                }
            }

            protected internal override string DesignerDescription
            {
                get
                {
                    return AppendDescriptions(base.DesignerDescription, "Enter the file size in bytes. You may also enter larger denominations qualified with the unit (i.e. \"5 MB\" / \"16 KB\" / \"1 GB\").");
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
        #endregion
    }
}
