/*
 * Turns configured file sizes into byte counts. A size is a leading run of digits, optionally
 * followed by a case-insensitive unit of B, KB, MB, GB or TB, where each step is a multiple of
 * 1024.
 */
using System;
using System.Text;

namespace ELBEFEN.Dravimex.Config
{
    internal static class ConfigFileSizeParser
    {
        public static long ParseSize(object value)
        {
            // Null or an empty string means zero. Longs pass through unchanged, and other
            // non-string values go through Convert.ToInt64.
            if (value == null || IsEmptyString(value))
                return 0L;

            if (value is long)
                return (long)value;

            if (value is string)
                return ParseSize((string)value);

            return Convert.ToInt64(value);
        }

        public static long ParseSize(string value)
        {
            long index;
            string unit;
            Parse(value, out index, out unit);

            // Example: "10 MB" splits into 10 and "MB", giving 10 * 1024 * 1024 = 10485760. "512"
            // has no unit and stays 512 bytes.
            if (string.IsNullOrEmpty(unit) || unit.Equals("B", StringComparison.OrdinalIgnoreCase))
                return index;

            if (unit.Equals("KB", StringComparison.OrdinalIgnoreCase))
                return index * 1024;

            if (unit.Equals("MB", StringComparison.OrdinalIgnoreCase))
                return index * 1024 * 1024;

            if (unit.Equals("GB", StringComparison.OrdinalIgnoreCase))
                return index * 1024 * 1024 * 1024;

            if (unit.Equals("TB", StringComparison.OrdinalIgnoreCase))
                return index * 1024 * 1024 * 1024 * 1024;

            // Any other trailing text, such as "10 XB", ends here.
            throw new InvalidOperationException(string.Format("Invalid file size unit: {0}.", value));
        }

        private static void Parse(string value, out long sizePart, out string unit)
        {
            StringBuilder builder = new StringBuilder(value.Length);
            int index = 0;
            foreach (char cur in value.ToCharArray())
            {
                if (!char.IsDigit(cur))
                    break;

                builder.Append(cur);
                index++;
            }

            // Input that does not begin with a digit has no size part and throws, and that
            // includes a leading sign or space.
            if (builder.Length == 0)
                throw new InvalidOperationException(string.Format("Invalid file size config value: {0}.", value));

            sizePart = long.Parse(builder.ToString());

            if (index >= value.Length)
            {
                unit = string.Empty;
                return;
            }

            // Whitespace between the number and the unit is trimmed, so "10MB" and "10 MB" parse
            // alike.
            unit = value.Substring(index).Trim();
        }

        private static bool IsEmptyString(object value)
        {
            return value is string && ((string)value).Length == 0;
        }
    }
}
