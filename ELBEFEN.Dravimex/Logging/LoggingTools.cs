using System;
using System.Globalization;
using System.IO;
using System.Text;

namespace ELBEFEN.Dravimex.Logging
{
    /// <summary>
    /// Helpers for the log file format: one entry per line, fields split by U+0001 and category
    /// levels by U+0002.
    /// </summary>
    internal static class LoggingTools
    {
        /// <summary>
        /// Returns the value without the characters that are not allowed in a file name.
        /// </summary>
        public static string GetSafeFileName( string value )
        {
            char[] invalid = Path.GetInvalidFileNameChars();
            StringBuilder safeFileName = new StringBuilder( value.Length );
            foreach ( char c in value )
            {
                if ( Array.IndexOf( invalid, c ) < 0 )
                    safeFileName.Append( c );
            }
            return safeFileName.ToString();
        }

        /// <summary>
        /// Writes a text field so that it stays on one line and holds no field or category
        /// delimiter: backslash, CR, LF, U+0001 and U+0002 are written as escapes. Null is written
        /// as an empty field.
        /// </summary>
        public static void WriteString( StreamWriter writer, string value )
        {
            if ( value == null )
                return;

            foreach ( char c in value )
            {
                switch ( c )
                {
                    case '\\': writer.Write( "\\\\" ); break;
                    case '\r': writer.Write( "\\r" ); break;
                    case '\n': writer.Write( "\\n" ); break;
                    case '\u0001': writer.Write( "\\1" ); break;
                    case '\u0002': writer.Write( "\\2" ); break;
                    default: writer.Write( c ); break;
                }
            }
        }

        /// <summary>
        /// Reverses WriteString. A backslash before any other character, or at the end, is kept
        /// as it stands.
        /// </summary>
        public static string ReadString( string value )
        {
            if ( value.IndexOf( '\\' ) < 0 )
                return value;

            StringBuilder result = new StringBuilder( value.Length );
            for ( int i = 0; i < value.Length; i++ )
            {
                char c = value[i];
                if ( c == '\\' && i + 1 < value.Length )
                {
                    switch ( value[i + 1] )
                    {
                        case '\\': c = '\\'; i++; break;
                        case 'r': c = '\r'; i++; break;
                        case 'n': c = '\n'; i++; break;
                        case '1': c = '\u0001'; i++; break;
                        case '2': c = '\u0002'; i++; break;
                    }
                }
                result.Append( c );
            }
            return result.ToString();
        }

        /// <summary>
        /// Writes an enum value as its number, so that renaming or adding names keeps old files
        /// readable.
        /// </summary>
        public static void WriteEnum<T>( StreamWriter writer, T value ) where T : struct, Enum
        {
            writer.Write( Convert.ToInt64( value, CultureInfo.InvariantCulture ).ToString( CultureInfo.InvariantCulture ) );
        }

        /// <summary>
        /// Reads an enum value written by WriteEnum; a name is accepted as well.
        /// </summary>
        public static bool TryReadEnum<T>( string value, out T result ) where T : struct, Enum
        {
            return Enum.TryParse<T>( value, out result );
        }

        /// <summary>
        /// Returns the level's own name for a log entry type. Other names that stand for the same
        /// level (see LogEntryTypes) would otherwise be shown in their place by ToString.
        /// </summary>
        public static string GetTypeName( LogEntryTypes type )
        {
            switch ( type )
            {
                case LogEntryTypes.Informational: return nameof( LogEntryTypes.Informational );
                case LogEntryTypes.Warning: return nameof( LogEntryTypes.Warning );
                case LogEntryTypes.Error: return nameof( LogEntryTypes.Error );
                default: return type.ToString();
            }
        }
    }
}
