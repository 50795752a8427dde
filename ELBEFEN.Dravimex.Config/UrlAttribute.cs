/*
 * Marks a configuration field as a URL and converts its stored value into a System.Uri.
 */
using System;
using System.Reflection;

namespace ELBEFEN.Dravimex.Config
{
    public class UrlAttribute : ConfigPropertyAttribute
    {
        #region [ Constructors ]

        public UrlAttribute() : base()
        {
        }

        public UrlAttribute(string configKey) : base(configKey)
        {
        }

        public UrlAttribute(string category, string configKey) : base(category, configKey)
        {
        }

        #endregion

        #region [ Inherited Methods ]

        internal override ConfigProperty CreateConfigProperty(ConfigKey configKey, object sourceObject, FieldInfo sourceField)
        {
            return new UrlConfigProperty(configKey, this, sourceObject, sourceField);
        }

        #endregion

        #region [ Nested Classes ]

        private class UrlConfigProperty : GConfigProperty<Uri>
        {
            #region [ Constructors ]

            internal UrlConfigProperty(ConfigKey configKey, ConfigPropertyAttribute attrib, object sourceObject, FieldInfo sourceField)
                : base(configKey, attrib, sourceObject, sourceField)
            {
                // Intentially Empty
            }

            #endregion

            #region [ Intentionally Overriden Methods ]

            /// <summary>
            /// Null stays null and an existing Uri is returned as is. Any other value is turned
            /// into text and parsed by the Uri constructor. That constructor needs an absolute URI
            /// and throws UriFormatException on relative or malformed text, including an empty
            /// string.
            /// </summary>
            protected override Uri ConvertToApplicationValue(object value)
            {
                if (value == null)
                    return null;

                if (value is Uri)
                    return (Uri)value;

                return new Uri(value.ToString());
            }

            #endregion
        }

        #endregion
    }
}
