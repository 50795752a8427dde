using System;
using System.Globalization;
using System.IO;

namespace ELBEFEN.Dravimex.Logging
{
    /// <summary>
    /// Individual log item stored in a log.
    /// </summary>
    public class LogEntry
    {
        #region Fields

        public DateTime EventTime;
        public LogEntryTypes Type;
        /// <summary>
        /// This is kept non-null by GetCategory in the constructors and in the Category setter.
        /// </summary>
        private Category _category;
        /// <summary>
        /// An empty subject makes the Subject getter take it from the message instead.
        /// </summary>
        private string _subject = String.Empty;
        public string Message;
        public DataItem Data;
        
        #endregion

        private static MemoryStream CreateMemoryStream(byte[] data)
        {
            MemoryStream stream = new MemoryStream(data);
            stream.Position = 0;
            return stream;
        }
        
        #region Constructors

        /// <summary>
        /// Creates a new log entry of type Informational with the default category.
        /// </summary>
        public LogEntry()
        {
            this.EventTime = DateTime.Now;
            this.Type = LogEntryTypes.Informational;
            this._category = Category.Default;
        }

        /// <summary>
        /// Parses one serialized line made of fields split by U+0001: time, type, category,
        /// subject, message and an optional data item. The field order must match WriteToStream.
        /// </summary>
        internal LogEntry(StreamReader reader, string line)
        {
            // break line into fields

            string[] values = line.Split(new char[] { '\u0001' });

            // Five or six fields are the only valid shapes. Any other count, or a field that fails
            // to parse, falls through and keeps the whole line as a data item.
            if (values.Length == 5 || values.Length == 6)
            {
                // read event time
                if (DateTime.TryParseExact(values[0], "MM-dd-yyyy HH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.None, out this.EventTime))
                {
                    // read log type
                    if (LoggingTools.TryReadEnum<LogEntryTypes>(values[1], out this.Type))
                    {
                        // read category
                        if (Category.TryRead(values[2], out this._category))
                        {
                            // Subject and message go through LoggingTools.ReadString, which is the
                            // counterpart of the WriteString used when the entry is written.
                            this._subject = LoggingTools.ReadString(values[3]);
                            this.Message = LoggingTools.ReadString(values[4]);
                            // read data item if on the line
                            if (values.Length == 6)
                            {
                                // The reader is passed along with the field, so a data item may
                                // read more from the stream than this line holds.
                                this.Data = new DataItem(reader, values[5]);
                            }
                            return;
                        }
                    }
                }
            }

            // if we got this far then this wasn't a valid log entry, so consider
            // the entire line to be a string message
            this._category = GetCategory(this._category);
            this.Data = new DataItem(line);
        }

        /// <summary>
        /// Writes one entry per line in the layout the reader expects. The data field and its
        /// separator are written only when Data is set, which gives the five-field form.
        /// </summary>
        public void WriteToStream(StreamWriter writer)
        {
            // The format must stay the same as the one in the reading constructor, or older lines
            // will no longer parse.
            writer.Write(this.EventTime.ToString("MM-dd-yyyy HH:mm:ss", CultureInfo.InvariantCulture));
            writer.Write('\u0001'); // control character
            LoggingTools.WriteEnum(writer, this.Type);
            writer.Write('\u0001'); // control character
            this._category.WriteTo(writer);
            writer.Write('\u0001'); // control character
            LoggingTools.WriteString(writer, this._subject);
            writer.Write('\u0001'); // control character
            LoggingTools.WriteString(writer, this.Message);
            if (this.Data != null)
            {
                writer.Write('\u0001'); // control character
                this.Data.WriteTo(writer);
            }
            writer.WriteLine();
        }

        /// <summary>
        /// Creates a log entry of type Informational with the default category, 
        /// and the specified message.
        /// </summary>
        public LogEntry(string message)
        {
            this.EventTime = DateTime.Now;
            this.Type = LogEntryTypes.Informational;
            this._category = Category.Default;
            this.Message = message;
        }

        /// <summary>
        /// Creates a new log entry of the specified type, with the default category.
        /// </summary>
        public LogEntry(LogEntryTypes type)
            : this()
        {
            this.Type = type;
        }

        /// <summary>
        /// Creates a new log entry of the specified type and with the specified message.
        /// </summary>
        public LogEntry(LogEntryTypes type, string message)
            : this(message)
        {
            this.Type = type;
        }

        /// <summary>
        /// Creates a new log entry for the category.
        /// </summary>
        public LogEntry(Category category, string message)
            : this(message)
        {
            // A null category is replaced by Category.Default here, and also in every other
            // constructor that takes a category.
            _category = GetCategory(category);
        }

        /// <summary>
        /// Creates a new log entry of the specified type and category.
        /// </summary>
        public LogEntry(LogEntryTypes type, Category category, string message)
            : this(type, message)
        {
            _category = GetCategory(category);
        }

        /// <summary>
        /// Creates a new log entry with the data and the specified message.
        /// </summary>
        public LogEntry(DataItem data, string message)
            : this(message)
        {
            Data = data;
        }

        /// <summary>
        /// Creates a new log entry of the type and data, and the specified message.
        /// </summary>
        public LogEntry(LogEntryTypes type, DataItem data, string message)
            : this(type, message)
        {
            Data = data;
        }

        /// <summary>
        /// Creates a new log entry with the data and a formattable message.
        /// </summary>
        public LogEntry(DataItem data, string message, params object[] args)
            : this(string.Format(message, args))
        {
            // string.Format throws if message is null or if its placeholders do not match args.
            Data = data;
        }

        /// <summary>
        /// Creates a new log entry of the type and data with a formattable message.
        /// </summary>
        public LogEntry(LogEntryTypes type, DataItem data, string message, params object[] args)
            : this(type, string.Format(message, args))
        {
            Data = data;
        }

        /// <summary>
        /// Creates a new log entry of the category and data, and the specified message.
        /// </summary>
        public LogEntry(Category category, DataItem data, string message)
            : this(data, message)
        {
            _category = GetCategory(category);
        }

        /// <summary>
        /// Creates a new log entry of the type, category and data, and the specified message.
        /// </summary>
        public LogEntry(LogEntryTypes type, Category category, DataItem data, string message)
            : this(type, data, message)
        {
            _category = GetCategory(category);
        }

        /// <summary>
        /// Creates a new log entry of the category and data with a formattable message.
        /// </summary>
        public LogEntry(Category category, DataItem data, string message, params object[] args)
            : this(data, message, args)
        {
            _category = GetCategory(category);
        }

        /// <summary>
        /// Creates a new log entry of the type, category and data with a formattable message.
        /// </summary>
        public LogEntry(LogEntryTypes type, Category category, DataItem data, string message, params object[] args)
            : this(type, data, message, args)
        {
            _category = GetCategory(category);
        }

        /// <summary>
        /// Creates a new log entry of type Error and the Exception's message for its
        /// subject, the Exception's ToString() method for the Message and the default
        /// category.
        /// </summary>
        public LogEntry(Exception ex) : this(ex.ToString())
        {
            this.Type = LogEntryTypes.Error;
            this._subject = ex.Message;
        }

        /// <summary>
        /// Creates a new log entry of type Error, with the supplied subject and 
        /// the Exception's ToString() method for the Message and the default category.
        /// </summary>
        public LogEntry(string subject, Exception ex)
            : this(ex)
        {
            this._subject = subject;
        }

        /// <summary>
        /// Creates a new log entry of the given type, with the supplied subject and 
        /// the Exception's ToString() method for the Message and the default category.
        /// </summary>
        public LogEntry(LogEntryTypes type, string subject, Exception ex)
            : this(ex)
        {
            Type = type;
            this._subject = subject;
        }

        /// <summary>
        /// Creates a new log entry of the given type, with the supplied Exception's subject
        /// and the Exception's ToString() method for the Message and the default category.
        /// </summary>
        public LogEntry(LogEntryTypes type, Exception ex) : this(ex)
        {
            Type = type;
        }

        /// <summary>
        /// Creates a new log entry of the category, with an Error type with the supplied 
        /// Exception's subject and ToString() method for the Message.
        /// </summary>
        public LogEntry(Category category, Exception ex)
            : this(ex)
        {
            _category = GetCategory(category);
        }

        /// <summary>
        /// Creates a new log entry for the category, with an Error type, with the supplied Exception's ToString() method for the
        /// Message and the supplied subject.
        /// </summary>
        public LogEntry(Category category, string subject, Exception ex)
            : this(subject, ex)
        {
            _category = GetCategory(category);
        }

        /// <summary>
        /// Creates a new log entry for the category, with the given type, with the supplied Exception's ToString() method for the
        /// Message and the supplied subject.
        /// </summary>
        public LogEntry(LogEntryTypes type, Category category, string subject, Exception ex)
            : this(type, subject, ex)
        {
            _category = GetCategory(category);
        }

        /// <summary>
        /// Creates a new log entry for the category, with the given message type and the Exception's subject
        /// and ToString() method for the Message.
        /// </summary>
        public LogEntry(LogEntryTypes type, Category category, Exception ex)
            : this(type, ex)
        {
            _category = GetCategory(category);
        }

        /// <summary>
        /// Creates a new log entry with the data, with an Error type with the supplied 
        /// Exception's subject and ToString() method for the Message.
        /// </summary>
        public LogEntry(Exception ex, DataItem data)
            : this(ex)
        {
            Data = data;
        }

        /// <summary>
        /// Creates a new log entry with the data, with an Error type, with the supplied Exception's ToString() method for the
        /// Message and the supplied subject.
        /// </summary>
        public LogEntry(string subject, Exception ex, DataItem data)
            : this(subject, ex)
        {
            Data = data;
        }

        /// <summary>
        /// Creates a new log entry with the data, with the given type, with the supplied Exception's ToString() method for the
        /// Message and the supplied subject.
        /// </summary>
        public LogEntry(LogEntryTypes type, string subject, Exception ex, DataItem data)
            : this(type, subject, ex)
        {
            Data = data;
        }

        /// <summary>
        /// Creates a new log entry with the data, with the given message type and the Exception's subject
        /// and ToString() method for the Message.
        /// </summary>
        public LogEntry(LogEntryTypes type, Exception ex, DataItem data)
            : this(type, ex)
        {
            Data = data;
        }

        /// <summary>
        /// Creates a new log entry of the category and data, with Error type and the Exception's
        /// subject and ToString() method for the message.
        /// </summary>
        public LogEntry(Category category, Exception ex, DataItem data)
            : this(ex, data)
        {
            _category = GetCategory(category);
        }

        /// <summary>
        /// Creates a new log entry of the category and data, with the supplied subject, Error type and 
        /// Exception's ToString() method for the Message.
        /// </summary>
        public LogEntry(Category category, string subject, Exception ex, DataItem data)
            : this(subject, ex, data)
        {
            _category = GetCategory(category);
        }

        /// <summary>
        /// Creates a new log entry for the category and data, with the given message type, supplied subject, and the Exception's
        /// ToString() method for the Message.
        /// </summary>
        public LogEntry(LogEntryTypes type, Category category, string subject, Exception ex, DataItem data)
            : this(type, subject, ex, data)
        {
            _category = GetCategory(category);
        }

        /// <summary>
        /// Creates a new log entry for the category and data, with the given message type and the Exception's subject
        /// and ToString() method for the Message.
        /// </summary>
        public LogEntry(LogEntryTypes type, Category category, Exception ex, DataItem data)
            : this(type, ex, data)
        {
            _category = GetCategory(category);
        }

        /// <summary>
        /// Creates a new log entry of the category and data with a message that can be
        /// formatted as part of construction.
        /// </summary>
        public LogEntry(LogEntryTypes type, Category category, string subject, DataItem data, string message, params object[] args)
            : this()
        {
            Type = type;
            _category = GetCategory(category);
            _subject = subject;
            Data = data;
            Message = String.Format(message, args);
        }

        #endregion

        private Category GetCategory(Category category)
        {
            if (category == null)
            {
                return Category.Default;
            }
            else
            {
                return category;
            }
        }

        public void SetException(Exception ex)
        {
            Type = LogEntryTypes.Error;
            // This goes through the Subject setter, so an empty exception message makes the
            // subject fall back to the message text.
            Subject = ex.Message;
            Message = ex.ToString();
        }

        #region Properties

        /// <summary>
        /// Gets or sets the category of the log entry.  If null is specified, then 
        /// the default category is used.
        /// </summary>
        public Category Category
        {
            get
            {
                return _category;
            }

            set { _category = GetCategory(value); }
        }
        
        /// <summary>
        /// Gets or sets the log entry subject.  If the subject has not been 
        /// explicitly set and is being retrieved, then the first 200 characters
        /// of the first line of the message is returned or, if it is a blank 
        /// message, an empty string.
        /// </summary>
        public string Subject
        {
            get
            {
                if (String.IsNullOrEmpty(_subject))
                {
                    if (String.IsNullOrEmpty(Message))
                    {
                        return String.Empty;
                    }

                    // Leading whitespace is skipped. The subject runs from the first non-space
                    // character up to, but not including, the next CR or LF.
                    bool inSubject = false;
                    int start = 0;
                    for (int charIndex = 0; charIndex < Message.Length; charIndex++)
                    {
                        char c = Message[charIndex];
                        if (!inSubject)
                        {
                            if (!Char.IsWhiteSpace(c))
                            {
                                start = charIndex;
                                inSubject = true;
                            }
                        }
                        else
                        {
                            if (c == '\n' || c == '\r')
                            {
                                return MessageSubString(start, charIndex - 1);
                            }
                        }

                        // This is capped at 200 characters. For example, with start 3, the check
                        // is met at charIndex 202, and the subject returned is Message[3..202].
                        if (inSubject && ((charIndex - start) + 1) >= 200)
                        {
                            // subject can only be 200 chars
                            return MessageSubString(start, charIndex);
                        }
                    }

                    // if we got to the end and are still within the subject, then 
                    // return the ending of the subject
                    if (inSubject)
                    {
                        return MessageSubString(start, Message.Length - 1);
                    }
                    else
                    {
                        return String.Empty;
                    }
                }
                else
                {
                    return _subject;
                }
            }

            set { _subject = value; }
        }

        /// <summary>
        /// Both end points are inclusive. A line break right after the start character gives end
        /// &lt; start, which returns an empty string.
        /// </summary>
        private string MessageSubString(int start, int end)
        {
            if(end >= start)
            {
                return Message.Substring(start, end - start + 1);
            }

            return String.Empty;
        }

        #endregion
    }
}
