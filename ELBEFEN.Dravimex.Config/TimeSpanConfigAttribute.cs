/*
 * Marks a configuration field as a time span and hands the parsing of its stored text to
 * ConfigTimeSpanParser.ParseTimeSpan. The designer shows the value as a string, so either a plain
 * millisecond count or a unit-qualified entry such as "5 MIN" can be typed. That text is converted
 * to a TimeSpan when the application value is read.
 */
using System;
using System.Reflection;

namespace ELBEFEN.Dravimex.Config
{
    public class TimeSpanConfigAttribute : ConfigPropertyAttribute
    {
        public TimeSpanConfigAttribute()
            : base()
        {
            // Intentially Empty
        }

        public TimeSpanConfigAttribute(string configKey)
            : base(configKey)
        {
            // Intentially Empty
        }

        public TimeSpanConfigAttribute(string category, string configKey)
            : base(category, configKey)
        {
            // Intentially Empty
        }

        #region [ Inherited Methods ]

        internal override ConfigProperty CreateConfigProperty(ConfigKey configKey, object sourceObject, FieldInfo sourceField)
        {
            return new TimeSpanConfigProperty(configKey, this, sourceObject, sourceField);
        }

        #endregion

        #region [ Nested Classes ]

        private class TimeSpanConfigProperty : GConfigProperty<TimeSpan>
        {
            internal TimeSpanConfigProperty(ConfigKey configKey, ConfigPropertyAttribute attrib, object sourceObject, FieldInfo sourceField)
                : base(configKey, attrib, sourceObject, sourceField)
            {
                //Intentially Empty.
            }

            protected override TimeSpan ConvertToApplicationValue(object value)
            {
                // Every raw value, null included, is passed on; how null, blank or unknown units
                // are handled is decided by the parser.
                return ConfigTimeSpanParser.ParseTimeSpan(value);
            }

            /// <summary>
            /// Shown as a string rather than a TimeSpan so the entry keeps the free-form text, with
            /// unit words, that the parser understands.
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
                    return AppendDescriptions(base.DesignerDescription, "Enter the span of time in milliseconds. You may also enter larger denominations qualified with the unit (i.e. \"2 sec\" / \"5 MIN\" / \"1 HR\" / \"7 days\").");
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
