/*
 * Marks a configuration field that names a .NET type and converts the stored name into a
 * System.Type when read; blank or missing values give null.
 */
using System;
using System.Reflection;

namespace ELBEFEN.Dravimex.Config
{
    public class SystemTypeAttribute : ConfigPropertyAttribute
    {
        public SystemTypeAttribute()
            : base()
        {
            // Intentially Empty
        }

        public SystemTypeAttribute(string configKey)
            : base(configKey)
        {
            // Intentially Empty
        }

        public SystemTypeAttribute(string category, string configKey)
            : base(category, configKey)
        {
            // Intentially Empty
        }

        #region [ Inherited Methods ]

        internal override ConfigProperty CreateConfigProperty(ConfigKey configKey, object sourceObject, FieldInfo sourceField)
        {
            return new SystemTypeConfigProperty(configKey, this, sourceObject, sourceField);
        }

        #endregion

        internal class SystemTypeConfigProperty : GConfigProperty<Type>
        {
            internal SystemTypeConfigProperty(ConfigKey configKey, ConfigPropertyAttribute attrib, object sourceObject, FieldInfo sourceField)
                : base(configKey, attrib, sourceObject, sourceField)
            {
                // Intentially Empty
            }

            protected override Type ConvertToApplicationValue(object value)
            {
                if (value == null || String.IsNullOrEmpty(value.ToString().Trim()))
                    return null;

                string typeName = value.ToString().Trim();

                // GetType is told to throw on an unresolved name and to ignore case, so a misspelt
                // name raises TypeLoadException instead of returning null. A name without an
                // assembly qualifier is only searched for in the executing assembly and the core
                // library.
                return System.Type.GetType(typeName, true, true);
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
