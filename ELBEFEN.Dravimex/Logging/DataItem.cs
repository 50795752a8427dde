using System;
using System.IO;

namespace ELBEFEN.Dravimex.Logging
{
    /// <summary>
    /// A payload stored as text. Binary data is kept as Base64, so ToString and ToByteArray both
    /// work from one string.
    /// </summary>
    public class DataItem
    {
        #region Enum DataItemType

        public enum DataItemType
        {
            String = 1,
            ByteArray = 2
        };

        #endregion
        
        /// <summary>
        /// This is never assigned here, so it is null.
        /// </summary>
        public static readonly DataItem Empty;
        private DataItemType _type;
        private string _data;

        // creates a new data item from the specified serialized value
        private DataItem(DataItemType type, string data)
        {
            _type = type;
            _data = data;    
        }

        /// <summary>
        /// Creates a new DataItem from the specified string value.
        /// </summary>
        public DataItem(string data)
        {
            _type = DataItemType.String;
            _data = data;
        }
        /// <summary>
        /// Creates a new DataItem from the specified binary data.
        /// </summary>
        public DataItem(byte[] data)
        {
            _data = Convert.ToBase64String(data);
            _type = DataItemType.ByteArray;
        }

        /// <summary>
        /// Returns the type of data this data item holds.
        /// </summary>
        public DataItemType Type
        {
            get
            {
                return _type;
            }
        }

        /// <summary>
        /// Returns the data item as a string.  If the type is a byte array, 
        /// then this method returns the data item as a Base-64 string using
        /// the System.Convert.ToBase64String() method.
        /// </summary>
        public override string ToString()
        {
            return _data;
        }

        /// <summary>
        /// Returns the data item as a byte[].  If the type is a string, then
        /// this method returns the string using the System.Convert.FromBase64String()
        /// method.
        /// </summary>
        public Byte[] ToByteArray()
        {
            // This works only for byte-array items or strings that are valid Base64. Other text
            // throws FormatException.
            return Convert.FromBase64String(_data);
        }

        /// <summary>
        /// Reads the form written by WriteTo: one type digit followed by the encoded data. A value
        /// shorter than two characters has no type prefix and is read whole as string data.
        /// </summary>
        internal DataItem(StreamReader reader, string value)
        {
            if (value.Length >= 2)
            {
                // Only '1' means a byte array, and any other first character is read as a string.
                // This matches WriteTo, which writes "1" for byte arrays and "2" for strings.
                if (value[0] == '1')
                {
                    _type = DataItemType.ByteArray;
                }
                else
                {
                    _type = DataItemType.String;
                }
                _data = LoggingTools.ReadString(value.Substring(1));
            }
            else
            {
                _type = DataItemType.String;
                _data = LoggingTools.ReadString(value);
            }
        }

        internal void WriteTo(StreamWriter writer)
        {
            if (_type == DataItemType.ByteArray)
            {
                writer.Write("1");
            }
            else
            {
                writer.Write("2");
            }
            LoggingTools.WriteString(writer, _data);
        }
    }
}
