/*
 * Marks a configuration field as a password whose stored text is the Base64 form of its UTF-8
 * bytes. PasswordConfigProperty decodes on both read paths, the application value and the value
 * shown in the designer, and encodes whatever the designer writes back, so the two directions must
 * stay paired. Null and empty strings bypass the encoding both ways and come out as null.
 */
using System;
using System.Text;
using System.Reflection;

namespace ELBEFEN.Dravimex.Config
{
    public class PasswordAttribute : ConfigPropertyAttribute
    {
        public PasswordAttribute()
            : base()
        {
            // Intentially Empty
        }

        public PasswordAttribute(string configKey)
            : base(configKey)
        {
            // Intentially Empty
        }

        public PasswordAttribute(string category, string configKey)
            : base(category, configKey)
        {
            // Intentially Empty
        }

        #region [ Inherited Methods ]

        internal override ConfigProperty CreateConfigProperty(ConfigKey configKey, object sourceObject, FieldInfo sourceField)
        {
            return new PasswordConfigProperty(configKey, this, sourceObject, sourceField);
        }

        #endregion

        #region [ Nested Classes ]

        private class PasswordConfigProperty : StringConfigProperty
        {
            internal PasswordConfigProperty(ConfigKey configKey, ConfigPropertyAttribute attrib, object sourceObject, FieldInfo sourceField)
                : base(configKey, attrib, sourceObject, sourceField)
            {
                // Intentially Left Empty
            }

            protected override string ConvertToApplicationValue(object value)
            {
                // The base string conversion runs first and its result is then decoded; stored
                // text that is not valid Base64 makes Convert.FromBase64String throw
                // FormatException.
                return FromBase64Text(base.ConvertToApplicationValue(value));
            }

            /// <summary>
            /// Unencodes the designer value from base64 and returns it.
            /// </summary>
            /// <returns></returns>
            protected internal override object GetDesignerValue()
            {
                return FromBase64Text(base.GetDesignerValue());
            }

            protected internal override void SetDesignerValue(object value)
            {
                // Encodes before handing the value to the base, so for example "abc" is stored as
                // "YWJj".
                base.SetDesignerValue(ToBase64Text(value));
            }

            /// <summary>
            /// The object overloads turn null into null and route everything else through ToString
            /// to the string versions.
            /// </summary>
            private string FromBase64Text(object value)
            {
                if (value == null) return null;

                return FromBase64Text(value.ToString());
            }

            private string FromBase64Text(string text)
            {
                // Empty text decodes to null rather than an empty string, so an empty password
                // reads back as null.
                if (String.IsNullOrEmpty(text)) return null;

                return System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(text));
            }

            private string ToBase64Text(object value)
            {
                if (value == null) return null;

                return ToBase64Text(value.ToString());
            }

            private string ToBase64Text(string text)
            {
                if (String.IsNullOrEmpty(text)) return null;

                return Convert.ToBase64String(Encoding.UTF8.GetBytes(text));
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
