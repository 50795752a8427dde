/*
 * Converts configuration values into TimeSpan. Null or empty gives zero, and numeric types are
 * read as milliseconds. Strings are either "Infinite" or a leading unsigned number followed by an
 * optional unit word, with matching always case-insensitive. Unknown units and strings with no
 * leading number throw InvalidOperationException.
 */
using System;

namespace ELBEFEN.Dravimex.Config {
internal static class ConfigTimeSpanParser {

		public static TimeSpan ParseTimeSpan(object value) {
			if (value == null || IsEmptyString(value))
				return TimeSpan.Zero;
			// For example, 1500 of type int gives 1.5 seconds. Any other non-string type goes
			// through Convert.ToInt64, which can throw for types it cannot convert.
			if (value is long || value is int || value is double || value is decimal)
				return TimeSpan.FromMilliseconds(Convert.ToDouble(value));
			else if (value is string)
				return ParseTimeSpan((string)value);
			else
				return TimeSpan.FromMilliseconds(Convert.ToInt64(value));
		}

		public static TimeSpan ParseTimeSpan(string value) {
			if (string.Equals(value, "Infinite", StringComparison.OrdinalIgnoreCase))
				return TimeSpan.FromTicks(-1);

			double numPart; string unit;
			Parse(value, out numPart, out unit);
			// A missing unit means milliseconds. For example, "250" gives 250 ms and "1.5 h" gives
			// 90 minutes.
			if (string.IsNullOrEmpty(unit) ||
				unit.Equals("ms", StringComparison.OrdinalIgnoreCase) ||
				unit.Equals("millisecond", StringComparison.OrdinalIgnoreCase) ||
				unit.Equals("milliseconds", StringComparison.OrdinalIgnoreCase)
				)
				return TimeSpan.FromMilliseconds(numPart);
			if (
				unit.Equals("s", StringComparison.OrdinalIgnoreCase) ||
				unit.Equals("sec", StringComparison.OrdinalIgnoreCase) ||
				unit.Equals("second", StringComparison.OrdinalIgnoreCase) ||
				unit.Equals("seconds", StringComparison.OrdinalIgnoreCase))
				return TimeSpan.FromSeconds(numPart);
			if (
				unit.Equals("m", StringComparison.OrdinalIgnoreCase) ||
				unit.Equals("min", StringComparison.OrdinalIgnoreCase) ||
				unit.Equals("mins", StringComparison.OrdinalIgnoreCase) ||
				unit.Equals("minute", StringComparison.OrdinalIgnoreCase) ||
				unit.Equals("minutes", StringComparison.OrdinalIgnoreCase))
				return TimeSpan.FromMinutes(numPart);
			if (
				unit.Equals("h", StringComparison.OrdinalIgnoreCase) ||
				unit.Equals("hr", StringComparison.OrdinalIgnoreCase) ||
				unit.Equals("hrs", StringComparison.OrdinalIgnoreCase) ||
				unit.Equals("hour", StringComparison.OrdinalIgnoreCase) ||
				unit.Equals("hours", StringComparison.OrdinalIgnoreCase))
				return TimeSpan.FromHours(numPart);
			if (
				unit.Equals("d", StringComparison.OrdinalIgnoreCase) ||
				unit.Equals("dy", StringComparison.OrdinalIgnoreCase) ||
				unit.Equals("dys", StringComparison.OrdinalIgnoreCase) ||
				unit.Equals("day", StringComparison.OrdinalIgnoreCase) ||
				unit.Equals("days", StringComparison.OrdinalIgnoreCase))
				return TimeSpan.FromDays(numPart);
			if (unit.Equals("tick", StringComparison.OrdinalIgnoreCase) || unit.Equals("ticks", StringComparison.OrdinalIgnoreCase))
				return TimeSpan.FromTicks(Convert.ToInt64(numPart));
			throw new InvalidOperationException(string.Format("Invalid time span unit: {0}.", value));
		}

		/// <summary>
		/// Only leading digits and dots are taken, so a sign or leading space, as in "-5s" or "
		/// 5s", leaves no number and throws. The remainder, trimmed, is the unit; for example, "10
		/// min" gives 10 and "min". double.Parse uses the current culture, and input such as
		/// "1.2.3" makes it throw FormatException.
		/// </summary>
		private static void Parse(string value, out double numPart, out string unit) {
			System.Text.StringBuilder numStr = new System.Text.StringBuilder(value.Length);
			int index = 0;
			foreach (char c in value.ToCharArray()) {
				if (!char.IsDigit(c) && c != '.') break;
				numStr.Append(c);
				++index;
			}
			if (numStr.Length == 0)
				throw new InvalidOperationException(string.Format("Invalid time span config value: {0}.", value));
			numPart = double.Parse(numStr.ToString());
			if (index >= value.Length) unit = string.Empty;
			else unit = value.Substring(index).Trim();
		}

		private static bool IsEmptyString(object value) {
			// Only a zero-length string counts as empty; whitespace goes on to string parsing and
			// fails there.
			return (value is string) && (((string)value).Length == 0);
		}
	}
}
