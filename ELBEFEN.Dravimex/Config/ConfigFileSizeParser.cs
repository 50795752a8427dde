/*
 * Converts a configuration size value, such as "5 MB" or a bare number, into a byte count. The
 * object overload routes by runtime type: null or an empty string yields 0, a long passes through
 * unchanged, and a string goes to the string overload. That overload uses Parse to split a leading
 * digit run from a trailing unit, then scales by powers of 1024.
 */
using System;
using System.Text;

namespace ELBEFEN.Dravimex.Config
{
    internal static class ConfigFileSizeParser
    {
        #region Methods

        public static long ParseSize(object value)
        {
            if (value == null || IsEmptyString(value))
            {
                return 0;
            }
            else if (value is Int64)
            {
                return (Int64)value;
            }
            else if (value is String)
            {
                return ParseSize((string)value);
            }
            else
            {
                return Convert.ToInt64(value);
            }
        }

        #endregion

        #region Private Static Methods

        public static long ParseSize(string value)
        {
            Int64 size;
            string unit;

            // Parse throws when the text does not start with a digit, so " 5 MB" and "MB" both
            // fail here.
            Parse(value, out size, out unit);

            // Example: "5 MB" gives size 5 and unit "MB", so 5 * 1024 * 1024 = 5242880 bytes.
            if (String.IsNullOrEmpty(unit) || unit.Equals("B", StringComparison.OrdinalIgnoreCase))
            {
                return size;
            }
            else if (unit.Equals("KB", StringComparison.OrdinalIgnoreCase))
            {
                return size * 1024;
            }
            else if (unit.Equals("MB", StringComparison.OrdinalIgnoreCase))
            {
                return size * 1024 * 1024;
            }
            else if (unit.Equals("GB", StringComparison.OrdinalIgnoreCase))
            {
                return size * 1024 * 1024 * 1024;
            }
            else if (unit.Equals("TB", StringComparison.OrdinalIgnoreCase))
            {
                return size * 1024 * 1024 * 1024 * 1024;
            }

            // The message quotes the whole input, not only the unit.
            throw new InvalidOperationException(string.Format("Invalid file size unit: {0}.", value));
        }

        private static void Parse(string value, out Int64 sizePart, out string unit)
        {
            StringBuilder size = new StringBuilder(value.Length);

            int unitStart = 0;
            // Only the leading digit run counts. A sign or decimal point ends it, so "1.5 GB"
            // leaves unit ".5 GB", which the caller rejects.
            foreach (char digit in value.ToCharArray())
            {
                if (!char.IsDigit(digit))
                {
                    break;
                }

                size.Append(digit);
                unitStart++;
            }

            if (size.Length == 0)
            {
                throw new InvalidOperationException(string.Format("Invalid file size config value: {0}.", value));
            }

            // A digit run too long for Int64 makes Int64.Parse throw.
            sizePart = Int64.Parse(size.ToString());

            if (unitStart >= value.Length)
            {
                unit = string.Empty;
            }
            else
            {
                // Trimming lets "5MB" and "5 MB" both yield the unit "MB".
                unit = value.Substring(unitStart).Trim();
            }
        }

        /// <summary>
        /// Returns true if the value has the specified type and it is an empty string.
        /// </summary>
        private static bool IsEmptyString(object value)
        {
            return (value is String && ((String)value).Length == 0);
        }

        #endregion
    }
}
