using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Threading;

namespace ELBEFEN.Dravimex.Logging
{
    /// <summary>
    /// Each instance holds a log on disk, and provides methods that enable writes to that log file.
    /// </summary>
    public abstract class Log : IDisposable
    {
        private static string _defaultLogFolder;
        private static long _defaultMaxSize;
        private string _logName;
        private string _logFolder;
        private long _maxSize;

        /// <summary>
        /// The default encoding is set first. The folder and size defaults are read under the
        /// config name "(Log Defaults)" and fall back to ".\Logs" and "5 MB".
        /// </summary>
        static Log()
        {
            DefaultLogFileEncoding = Encoding.UTF8;

            _defaultLogFolder = ConfigSettings.ReadLogFolder( "(Log Defaults)", @".\Logs" );
            _defaultMaxSize = ConfigSettings.ReadLogMaxSize( "(Log Defaults)", "5 MB" );
        }

        /// <summary>
        /// Returns the default log folder to use if none is given with an instantiation.s
        /// </summary>
        public static string DefaultLogFolder
        {
            get { return _defaultLogFolder; }
        }
        /// <summary>
        /// Returns the number of bytes to allow for a log size before trimming log files.
        /// </summary>
        public static long DefaultMaxSize
        {
            get { return _defaultMaxSize; }
        }

        /// <summary>
        /// Returns the calculated log file path for the given log name.
        /// </summary>
        /// <param name="logName"></param>
        /// <param name="logFolder"></param>
        /// <returns></returns>
        public static string GetLogFilePath( string logName, string logFolder )
        {
            // Spaces are removed before the name is made file-safe, so log names that differ only
            // in spaces share one file.
            return Path.Combine( logFolder, LoggingTools.GetSafeFileName( logName.Replace( " ", "" ) ) + ".logx" );
        }

        /// <summary>
        /// Delegate used by the Log constructor to obtain the log name.
        /// </summary>
        /// <param name="log">The log requesting the log name.</param>
        /// <returns>A string containing the log name. Should not be empty or null.</returns>
        public delegate string FindLogNameHandler( Log log );

        /// <summary>
        /// Instantiates a new log based on the information returned from the given "handler" function.
        /// </summary>
        /// <param name="handler"></param>
        protected Log( FindLogNameHandler handler )
        {
            // The handler receives this instance before any field is set, so LogName, LogFolder
            // and LogFilePath are not yet usable from inside it.
            Initialize( handler.Invoke( this ) );
        }
        /// <summary>
        /// Instantiates a new log with the given name, folder and log file maximum size parameters. Config settings related
        /// to the instance will still be used, although only to determine if the default log folder and max size should
        /// be used when the log folder path or max size is not given.
        /// </summary>
        /// <param name="logName"></param>
        /// <param name="logFolder">Non-empty/null String if the default is Log.DefaultLogFolder, else if an empty/null
        /// String is given it is ignored.</param>
        /// <param name="maxSize">Non-negative number if the default is Log.DefaultMaxSize, 
        /// else if less than zero it is ignored.</param>
        protected Log( string logName, string logFolder, long maxSize )
        {
            Initialize( logName, logFolder, maxSize );
        }
        /// <summary>
        /// Instantiates a new log with the given configLogName parameter. The constructor obtains the rest of the
        /// necessary information from the configuration file with the given name.
        /// </summary>
        /// <param name="configLogName"></param>
        protected Log( string configLogName )
            : this( configLogName,
                ConfigSettings.ReadLogFolder( configLogName, DefaultLogFolder ),
                ConfigSettings.ReadLogMaxSize( configLogName, DefaultMaxSize ) )
        {
        }

        private void Initialize( string configLogName )
        {
            Initialize( configLogName,
                ConfigSettings.ReadLogFolder( configLogName, DefaultLogFolder ),
                ConfigSettings.ReadLogMaxSize( configLogName, DefaultMaxSize ) );
        }

        /// <summary>
        /// Initialization may happen only once; a second call throws when a name is already set.
        /// </summary>
        private void Initialize( string logName, string logFolder, long maxSize )
        {
            if ( !String.IsNullOrEmpty( _logName ) )
                throw new InvalidOperationException( "Object has already been initialized." );

            _logName = logName;
            // LogFolder always holds the full folder name returned by ConfigSettings, not the
            // value passed in.
            _logFolder = ConfigSettings.GetFullFolderName( logFolder );
            _maxSize = maxSize;

            // The fields have already been assigned by the time this throws for an empty name.
            if ( String.IsNullOrEmpty( LogName ) )
                throw new InvalidOperationException( "Log name not configured." );
        }


        /// <summary>
        /// Returns the configured name of the log.
        /// </summary>
        public string LogName
        {
            get { return _logName; }
        }
        private String _logFilePath;
        /// <summary>
        /// Returns the full path to the log's current log file. The file may not yet exist because no log entries have been written.
        /// </summary>
        public virtual string LogFilePath
        {
            get
            {
                // The path is computed on first use and then cached, which relies on LogName and
                // LogFolder never changing after Initialize.
                if ( _logFilePath == null )
                    _logFilePath = GetLogFilePath( LogName, LogFolder );
                return _logFilePath;
            }
        }
        /// <summary>
        /// Returns the log folder configured for the log or the when not configured, the default value.
        /// </summary>
        public virtual string LogFolder
        {
            get
            {
                return _logFolder;
            }
        }
        internal LogInfo LogInfo
        {
            // A new LogInfo is built on every access.
            get { return new LogInfo( LogName, LogFilePath ); }
        }
        /// <summary>
        /// Returns the max size, in bytes, configured for the log.
        /// </summary>
        public long MaxSize
        {
            get { return _maxSize; }
        }
        /// <summary>
        /// Indicates whether this log can be written to. Immutable and probably unnecessary, as can an instance with callable
        /// methods that don't manipulate data be considered readonly?
        /// </summary>
        protected virtual bool IsReadOnly
        {
            get { return false; }
        }

        /// <summary>
        /// Blocks the calling thread until any related backgrounds threads, often those writing to disk, are finished/flushed.
        /// </summary>
        public void WaitForLogFlush()
        {
            // A worker is started first, so queued entries still get written when no worker is
            // running. The wait then polls the flag every 250 ms.
            CheckBackgroundWrite();
            while ( _backgroundThreadWriting.Value )
            {
                Thread.Sleep( 250 );
                // During application domain unload the wait gives up, because the worker may not
                // run to completion then.
                if ( AppDomain.CurrentDomain.IsFinalizingForUnload() )
                    return;
            }
        }
        private void CheckBackgroundWrite()
        {
            Boolean success = false;
            // Only the caller for which ToggleValue(true) returns true queues a worker. This keeps
            // a single writer thread on the queue and file at a time.
            if ( _backgroundThreadWriting.ToggleValue( true ) )
            {
                try
                {
                    // The "Unsafe" keyword here means the application's entire ExecutionContext is not flowed, meaning the
                    // executing thread in the thread pool won't have it's call stack reaching this thread in the pool here.
                    // That explains why the logging system has code to write the App domain name or application exe, process id and
                    // thread id to the log.
                    if ( ThreadPool.UnsafeQueueUserWorkItem( WriteToLogBackground, null ) )
                        success = true;
                }
                finally
                {
                    // If queueing failed or threw, the flag is cleared so a later Write or flush
                    // can try again. Otherwise entries would stay queued with no worker to write
                    // them.
                    if ( !success )
                        _backgroundThreadWriting.Value = false;
                }
            }
        }

        private void WriteToLogBackground( object state )
        {
            // Flag that does not flip our background thread status until the thread quits in the outer loop or 
            // until an unknown error occurs. Fix a bug where the thread quits, setting the status variable before the while loop
            // checks if it should, and the application continuously tries to end the background logging thread (causing CPU to max out).
            bool flipStatusBackToFalse = true;
            FileStream fileStream = null;
            StreamWriter writer = null;

            try
            {
                try
                {
                    // Entries are moved out of the queue under the lock and written outside it, so
                    // callers of Write never wait on disk I/O.
                    List<LogEntry> workItems = new List<LogEntry>();

                    while ( true )
                    {
                        // Get a list of current items to work on
                        lock ( this )
                        {
                            if ( _queue.Count > 0 )
                            {
                                while ( _queue.Count > 0 )
                                    workItems.Add( _queue.Dequeue() );
                            }
                        }

                        // Work on them if it was in fact requested, or quit
                        if ( workItems.Count > 0 )
                        {
                            // The stream and writer are opened lazily and kept across batches for
                            // the life of this worker. Both are disposed in the finally below.
                            if ( fileStream == null )
                                fileStream = OpenLogFileStream( FileMode.Append );

                            if ( writer == null )
                                writer = new StreamWriter( fileStream, LogFileEncoding );

                            int iteration = 0;
                            foreach ( LogEntry entry in workItems )
                            {
                                // Every 100 entries, flush to disk and check whether the log file must be rearranged
                                if ( iteration >= 100 )
                                {
                                    // Flushing first makes fileStream.Length include everything
                                    // written so far, and CheckLogRearrange compares that length
                                    // against the limit.
                                    writer.Flush();
                                    fileStream.Flush();
                                    iteration = 0;
                                    // A rollover closes the old stream, so a new writer is needed
                                    // over the stream it returns.
                                    if ( CheckLogRearrange( ref fileStream ) )
                                        writer = new StreamWriter( fileStream, LogFileEncoding );
                                }

                                // Write the current item
                                entry.WriteToStream( writer );
                                iteration++;
                            }

                            // Flush at the end of each work queue processing
                            writer.Flush();
                            fileStream.Flush();
                            // After a rollover below, writer is set to null and is rebuilt over
                            // the new stream on the next batch.
                            workItems.Clear();

                            // Check the log size
                            if ( CheckLogRearrange( ref fileStream ) )
                                writer = null;
                        }
                        else
                        {
                            // This makes other methods know they should start the thread again when they
                            // request a Thread Pool thread with a call stack!!
                            _backgroundThreadWriting.Value = false;
                            // The flag has already been released here, so the finally must not
                            // clear it again; another thread may have set it since and queued its
                            // own worker.
                            flipStatusBackToFalse = false;

                            // Check whether other methods called from another thread started the background
                            // thread before the current thread had changed the _backgroundThreadWriting flag back to false,
                            // making the check fail, or if thread pool threads were queues to resume this thread.
                            bool pendingItems = false;
                            // The queue is checked again after the flag is released. This covers
                            // an entry that arrived just before the release, whose
                            // CheckBackgroundWrite still saw the flag set. This worker resumes
                            // only if it takes the flag back; if another caller took it first,
                            // that caller's worker handles the queue.
                            lock ( this )
                            {
                                pendingItems = ( _queue.Count > 0 );
                            }
                            if ( !pendingItems || !_backgroundThreadWriting.ToggleValue( true ) )
                                break;

                            // ReSharper disable once RedundantAssignment
                            flipStatusBackToFalse = true;
                        }
                    }
                }
                catch ( ThreadAbortException ) { }
                catch ( Exception ex )
                {
                    // Any other error ends this worker and is appended to the side .err file.
                    // Entries still held in workItems are not written.
                    this.LogCatastrophicError( ex, "WriteToLogBackground" );
                }
            }
            finally
            {
                try
                {
                    if ( writer != null )
                        writer.Dispose();
                    if ( fileStream != null )
                        fileStream.Dispose();
                }
                catch
                {
                }
                finally
                {
                    // The flag is cleared on every exit, except when the no-work path has already
                    // released it.
                    if ( flipStatusBackToFalse )
                        _backgroundThreadWriting.Value = false;
                }
            }
        }

        /// <summary>
        /// Returns true only when the current file was moved aside and fileStream now refers to a
        /// new, empty file. Rollover happens once the file reaches a quarter of MaxSize; for
        /// example, MaxSize 4000 rolls over at 1000 bytes. A MaxSize of 0 or less disables both
        /// rollover and trimming.
        /// </summary>
        private bool CheckLogRearrange( ref FileStream fileStream )
        {
            // Start shifting the log file once it reaches a quarter of the max log size
            if ( MaxSize > 0 && fileStream.Length >= ( this.MaxSize / 4 ) )
            {
                // The file must be closed before File.Move can rename it.
                fileStream.Close();
                fileStream = null;

                // Create a numbered current log file in its place
                for ( int index = 0; index <= 1000; index++ )
                {
                    // Any failure for a number, including losing the name to another process,
                    // moves on to the next number. If number 1000 also fails, the method throws
                    // and fileStream stays null.
                    try
                    {
                        // Numbers .0, .1 and so on up to .1000 are tried, and the first free one
                        // is taken; for example, App.logx moves to App.0.logx when that name is
                        // unused.
                        string f = this.GetRelatedLogFileName( index.ToString(), true );

                        // If the numbered file name is free, move the current log file there
                        if ( !File.Exists( f ) )
                        {
                            File.Move( this.LogFilePath, f );
                            // FileMode.Create starts a new, empty current file at the original
                            // path.
                            fileStream = File.Open( this.LogFilePath, FileMode.Create, FileAccess.Write, FileShare.ReadWrite );
                            this.TrimLogFilesToSize();
                            return true;
                        }
                    }
                    catch { } // Retry another file name

                    // Give up once every file name has been tried
                    if ( index == 1000 )
                        throw new ApplicationException( "The log files could not be rearranged." );
                }
            }

            // Still trim the numbered log files
            TrimLogFilesToSize();
            // Trimming runs on every check, whether or not a rollover happened.
            return false;
        }

        private static string GetRelatedLogFileName( string logFilePath, string relatedId, bool fullPathName )
        {
            // Put an id into the filename, eg. .logx becomes .1.logx
            var name = Path.GetFileNameWithoutExtension( logFilePath ) + "." + relatedId + Path.GetExtension( logFilePath );
            // For example, "C:\Logs\App.logx" with id "3" gives "C:\Logs\App.3.logx", or
            // "App.3.logx" when the folder is not wanted.
            return ( fullPathName ) ? Path.Combine( Path.GetDirectoryName( logFilePath ), name ) : name;
        }
        private string GetRelatedLogFileName( string relatedId, bool fullPathName )
        {
            return GetRelatedLogFileName( LogFilePath, relatedId, fullPathName );
        }

        private FileStream OpenLogFileStream( FileMode mode )
        {
            // Returns a file stream opened by using a FileStream instance's internal settings, allowing the consuming
            //  code to just get an open stream waiting for output with no options or setup required.
            Directory.CreateDirectory( Path.GetDirectoryName( this.LogFilePath ) );
            // FileShare.ReadWrite lets other readers and writers open the file while this stream
            // holds it.
            return File.Open( this.LogFilePath, mode, FileAccess.Write, FileShare.ReadWrite );
        }

        /// <summary>
        /// Returns an Encoding instance that can be used when writing log file contents.
        /// </summary>
        protected virtual Encoding LogFileEncoding
        {
            get { return DefaultLogFileEncoding; }
        }
        /// <summary>
        /// Default method for encoding log file output.
        /// </summary>
        internal static readonly Encoding DefaultLogFileEncoding;

        internal static FileInfo[] GetRelatedLogFiles( string logFilePath )
        {
            List<FileInfo> files = new List<FileInfo>();
            if ( Directory.Exists( Path.GetDirectoryName( logFilePath ) ) )
            {
                // With the id "*", this becomes a search pattern such as "App.*.logx", which
                // matches the numbered files. The current file is excluded below in case the
                // pattern also matches it.
                var relatedFilePaths = GetRelatedLogFileName( logFilePath, "*", false );
                foreach ( string file in Directory.GetFiles( Path.GetDirectoryName( logFilePath ), relatedFilePaths ) )
                {
                    // Don't return the current log path
                    if ( !String.Equals( file, logFilePath, StringComparison.OrdinalIgnoreCase ) )
                        files.Add( new FileInfo( file ) );
                }
            }

            return files.ToArray();
        }
        private FileInfo[] GetRelatedLogFiles()
        {
            return GetRelatedLogFiles( LogFilePath );
        }
        private void TrimLogFilesToSize()
        {
            //
            // Trim rearranged numbered log files to the log max size parameter
            //
            try
            {
                // Get the number of bytes necessary to hold all files
                long size = 0;
                // The current file counts toward the total but is never deleted here.
                if ( File.Exists( LogFilePath ) )
                    size = new FileInfo( LogFilePath ).Length;

                FileInfo[] logs = GetRelatedLogFiles();
                if ( logs.Length > 0 )
                {
                    // Combine sizes
                    foreach ( FileInfo info in logs )
                        size += info.Length;

                    // Trim result, remove oldest first
                    if ( MaxSize > 0 && size > MaxSize )
                    {
                        // Files are sorted by last write time, oldest first, so the oldest
                        // numbered files are deleted first.
                        Array.Sort<FileInfo>( logs, CompareRelatedLogFiles );
                        foreach ( FileInfo info in logs )
                        {
                            long length = info.Length;
                            // A file is deleted only if the remaining files still reach MaxSize.
                            // The total can therefore stay above MaxSize by less than the oldest
                            // remaining file's length. For example, with MaxSize 100, a current
                            // file of 10 and numbered files of 40, 30 and 30 (total 110), removing
                            // the 40 would leave 70, so nothing is deleted.
                            if ( ( size - length ) < MaxSize )
                                break;

                            info.Delete();
                            size -= length;
                        }
                    }
                }
            }
            catch ( Exception ex )
            {
                // The failure is appended to the side .err file rather than queued, so it does
                // not give the running worker another entry to write.
                this.LogCatastrophicError( ex, "TrimLogFilesToSize" );
            }
        }

        private int CompareRelatedLogFiles( FileInfo info1, FileInfo info2 )
        {
            // Comparison for Array.Sort: the earlier LastWriteTime sorts first.
            return info1.LastWriteTime.CompareTo( info2.LastWriteTime );
        }

        private void LogCatastrophicError( Exception ex, string source )
        {
            // Last resort
            try
            {
                // Writes beside the log file, for example App.logx.err, without going through the
                // queue. Any failure here is swallowed so the worker still exits through its
                // finally.
                System.IO.File.AppendAllText( LogFilePath + ".err",
                    String.Format( "{0:MM/dd/yyyy HH:mm:ss} - {1}\r\n{2}\r\n\r\n", DateTime.Now, source, ex.ToString() ) );
            }
            catch { }
        }


        /// <summary>
        /// Queues the given log entry.
        /// </summary>
        /// <param name="entry"></param>
        public void Write( LogEntry entry )
        {
            // Only new writes are refused after Dispose; entries already queued are still written
            // by the worker.
            if ( _disposed.Value )
                throw new ObjectDisposedException( "Log" );

            // Potential threaded writes to the queue follow, so lock the queue
            lock ( this )
            {
                // This is the same lock the worker uses to dequeue and to recheck for an empty
                // queue. Outside code that locks this instance contends with both.
                _queue.Enqueue( entry );
            }
            // This runs after every enqueue, and it queues a worker only when none holds the flag.
            CheckBackgroundWrite();
        }
        private readonly Queue<LogEntry> _queue = new Queue<LogEntry>();

        /// <summary>
        /// Queues a log entry based on the given message.
        /// </summary>
        /// <param name="message"></param>
        public void Write( string message )
        {
            Write( new LogEntry( DefaultCategory, message ) );
        }
        /// <summary>
        /// Queues a log entry based on the given type and message. Stack trace and exception information is not included.
        /// </summary>
        /// <param name="type"></param>
        /// <param name="message"></param>
        public void Write( LogEntryTypes type, string message )
        {
            Write( new LogEntry( type, DefaultCategory, message ) );
        }
        /// <summary>
        /// Queues a log entry based on the given category and message. Stack trace and exception information is not included.
        /// </summary>
        public void Write( Category category, string message )
        {
            Write( new LogEntry( category, message ) );
        }
        /// <summary>
        /// Queues a log entry based on the given category and message. Stack trace and exception information is not included.
        /// </summary>
        public void Write( LogEntryTypes type, Category category, string message )
        {
            Write( new LogEntry( type, category, message ) );
        }

        /// <summary>
        /// Queues a log entry based on the given data and message. Stack trace and exception information is not included.
        /// </summary>
        public void Write( DataItem data, string message )
        {
            Write( new LogEntry( DefaultCategory, data, message ) );
        }
        /// <summary>
        /// Queues a log entry based on the given data and message. Stack trace and exception information is not included.
        /// </summary>
        public void Write( LogEntryTypes type, DataItem data, string message )
        {
            Write( new LogEntry( type, DefaultCategory, data, message ) );
        }
        /// <summary>
        /// Queues a log entry based on the given data and message. Stack trace and exception information is not included.
        /// </summary>
        public void Write( DataItem data, string message, params object[] args )
        {
            Write( new LogEntry( DefaultCategory, data, message, args ) );
        }
        /// <summary>
        /// Queues a log entry based on the given data and message. Stack trace and exception information is not included.
        /// </summary>
        public void Write( LogEntryTypes type, DataItem data, string message, params object[] args )
        {
            Write( new LogEntry( type, DefaultCategory, data, message, args ) );
        }
        /// <summary>
        /// Queues a log entry based on the given category, data and message. Stack trace and exception information is not included.
        /// </summary>
        public void Write( Category category, DataItem data, string message )
        {
            Write( new LogEntry( category, data, message ) );
        }
        /// <summary>
        /// Queues a log entry based on the given category, data and message. Stack trace and exception information is not included.
        /// </summary>
        public void Write( LogEntryTypes type, Category category, DataItem data, string message )
        {
            Write( new LogEntry( type, category, data, message ) );
        }
        /// <summary>
        /// Queues a log entry based on the given category, data and message. Stack trace and exception information is not included.
        /// </summary>
        public void Write( Category category, DataItem data, string message, params object[] args )
        {
            Write( new LogEntry( category, data, message, args ) );
        }
        /// <summary>
        /// Queues a log entry based on the given category, data and message. Stack trace and exception information is not included.
        /// </summary>
        public void Write( LogEntryTypes type, Category category, DataItem data, string message, params object[] args )
        {
            Write( new LogEntry( type, category, data, message, args ) );
        }

        /// <summary>
        /// Queues a log entry based on the given in-focus exception. The entry's message is derived from the exception, along with
        /// the exception's stack trace and exception information.
        /// </summary>
        /// <param name="ex"></param>
        public void Write( Exception ex )
        {
            Write( new LogEntry( DefaultCategory, ex ) );
        }
        /// <summary>
        /// Queues a log entry based on the given in-focus exception and subject. The entry's message is derived from the exception, along with
        /// the exception's stack trace and exception information.
        /// </summary>
        /// <param name="subject"></param>
        /// <param name="ex"></param>
        public void Write( string subject, Exception ex )
        {
            Write( new LogEntry( DefaultCategory, subject, ex ) );
        }
        /// <summary>
        /// Queues a log entry based on the given type, subject and in-focus exception. The entry's message is derived from the exception, along with
        /// the exception's stack trace and exception information.
        /// </summary>
        /// <param name="ex"></param>
        public void Write( LogEntryTypes type, string subject, Exception ex )
        {
            Write( new LogEntry( type, DefaultCategory, subject, ex ) );
        }
        /// <summary>
        /// Queues a log entry based on the given type, subject and in-focus exception. The entry's message is derived from the exception, along with
        /// the exception's stack trace and exception information.
        /// </summary>
        /// <param name="type"></param>
        /// <param name="ex"></param>
        public void Write( LogEntryTypes type, Exception ex )
        {
            Write( new LogEntry( type, DefaultCategory, ex ) );
        }
        /// <summary>
        /// Queues a log entry based on the given category and in-focus exception. The entry's message is derived from the exception, along with
        /// the exception's stack trace and exception information.
        /// </summary>
        /// <param name="ex"></param>
        /// <param name="category"></param>
        public void Write( Category category, Exception ex )
        {
            Write( new LogEntry( category, ex ) );
        }
        /// <summary>
        /// Queues a log entry based on the given category, subject and in-focus exception. The entry's message is derived from the exception, along with
        /// the exception's stack trace and exception information.
        /// </summary>
        /// <param name="subject"></param>
        /// <param name="ex"></param>
        /// <param name="category"></param>
        public void Write( Category category, string subject, Exception ex )
        {
            Write( new LogEntry( category, subject, ex ) );
        }
        /// <summary>
        /// Queues a log entry based on the given type, category, subject and in-focus exception. The entry's message is derived from the exception, along with
        /// the exception's stack trace and exception information.
        /// </summary>
        /// <param name="ex"></param>
        /// <param name="category"></param>
        public void Write( LogEntryTypes type, Category category, string subject, Exception ex )
        {
            Write( new LogEntry( type, category, subject, ex ) );
        }
        /// <summary>
        /// Queues a log entry based on the given type, category and in-focus exception. The entry's message is derived from the exception, along with
        /// the exception's stack trace and exception information.
        /// </summary>
        /// <param name="type"></param>
        /// <param name="ex"></param>
        /// <param name="category"></param>
        public void Write( LogEntryTypes type, Category category, Exception ex )
        {
            Write( new LogEntry( type, category, ex ) );
        }

        /// <summary>
        /// Queues a log entry based on the given exception and data. The entry's message is derived from the exception, along with
        /// the exception's stack trace and exception information.
        /// </summary>
        /// <param name="ex"></param>
        /// <param name="data"></param>
        public void Write( Exception ex, DataItem data )
        {
            Write( new LogEntry( DefaultCategory, ex, data ) );
        }
        /// <summary>
        /// Queues a log entry based on the given subject, exception and data. The entry's message is derived from the exception, along with
        /// the exception's stack trace and exception information.
        /// </summary>
        /// <param name="subject"></param>
        /// <param name="ex"></param>
        /// <param name="data"></param>
        public void Write( string subject, Exception ex, DataItem data )
        {
            Write( new LogEntry( DefaultCategory, subject, ex, data ) );
        }
        /// <summary>
        /// Queues a log entry based on the given type, subject, exception and data. The entry's message is derived from the exception, along with
        /// the exception's stack trace and exception information.
        /// </summary>
        /// <param name="ex"></param>
        /// <param name="data"></param>
        public void Write( LogEntryTypes type, string subject, Exception ex, DataItem data )
        {
            Write( new LogEntry( type, DefaultCategory, subject, ex, data ) );
        }
        /// <summary>
        /// Queues a log entry based on the given type, exception and data. The entry's message is derived from the exception, along with
        /// the exception's stack trace and exception information.
        /// </summary>
        /// <param name="type"></param>
        /// <param name="ex"></param>
        /// <param name="data"></param>
        public void Write( LogEntryTypes type, Exception ex, DataItem data )
        {
            Write( new LogEntry( type, DefaultCategory, ex, data ) );
        }
        /// <summary>
        /// Queues a log entry based on the given category, exception and data. The entry's message is derived from the exception, along with
        /// the exception's stack trace and exception information.
        /// </summary>
        /// <param name="ex"></param>
        /// <param name="data"></param>
        /// <param name="category"></param>
        public void Write( Category category, Exception ex, DataItem data )
        {
            Write( new LogEntry( category, ex, data ) );
        }
        /// <summary>
        /// Queues a log entry based on the given category, subject, exception and data. The entry's message is derived from the exception, along with
        /// the exception's stack trace and exception information.
        /// </summary>
        /// <param name="subject"></param>
        /// <param name="ex"></param>
        /// <param name="data"></param>
        /// <param name="category"></param>
        public void Write( Category category, string subject, Exception ex, DataItem data )
        {
            Write( new LogEntry( category, subject, ex, data ) );
        }
        /// <summary>
        /// Queues a log entry based on the given type, category, subject, exception and data. The entry's message is derived from the exception, along with
        /// the exception's stack trace and exception information.
        /// </summary>
        /// <param name="ex"></param>
        /// <param name="data"></param>
        /// <param name="category"></param>
        public void Write( LogEntryTypes type, Category category, string subject, Exception ex, DataItem data )
        {
            Write( new LogEntry( type, category, subject, ex, data ) );
        }
        /// <summary>
        /// Queues a log entry based on the given type, category, exception and data. The entry's message is derived from the exception, along with
        /// the exception's stack trace and exception information.
        /// </summary>
        /// <param name="type"></param>
        /// <param name="ex"></param>
        /// <param name="data"></param>
        /// <param name="category"></param>
        public void Write( LogEntryTypes type, Category category, Exception ex, DataItem data )
        {
            Write( new LogEntry( type, category, ex, data ) );
        }

        /// <summary>
        /// Queues a log entry based on the given subject and message. This log entry will be of type "Informational".
        /// </summary>
        /// <param name="category"></param>
        /// <param name="subject"></param>
        /// <param name="message"></param>
        public void Write( Category category, string subject, string message, params object[] args )
        {
            // This overload always uses the Informational type and passes no data item.
            Write( new LogEntry( LogEntryTypes.Informational, category, subject, null, message, args ) );
        }
        /// <summary>
        /// Queues a log entry of the given type based on the given subject and message.
        /// </summary>
        /// <param name="type"></param>
        /// <param name="category"></param>
        /// <param name="subject"></param>
        /// <param name="message"></param>
        public void Write( LogEntryTypes type, Category category, string subject, string message, params object[] args )
        {
            Write( new LogEntry( type, category, subject, null, message, args ) );
        }
        /// <summary>
        /// Queues a log entry based on the given subject and message with data.
        /// </summary>
        /// <param name="type"></param>
        /// <param name="category"></param>
        /// <param name="subject"></param>
        /// <param name="message"></param>
        public void Write( LogEntryTypes type, Category category, string subject, DataItem data, string message, params Object[] args )
        {
            Write( new LogEntry( type, category, subject, data, message, args ) );
        }

        #region Dispose Pattern
        protected virtual void Dispose( bool disposing )
        {
            // This only marks the instance as disposed. It neither waits for nor stops the
            // background writer, and the file is released when that worker finishes.
            _disposed.ToggleValue( true );
        }

        /// <summary>
        /// Every Write overload without a category argument uses this, so overriding it changes the
        /// category for all of them.
        /// </summary>
        protected virtual Category DefaultCategory
        {
            get { return Category.Default; }
        }
        /// <summary>
        /// Implements the IDisposable interface.
        /// </summary>
        public void Dispose()
        {
            Dispose( true );
            GC.SuppressFinalize( this );
        }
        /// <summary>
        /// Set while a worker owns the queue and the file. It is read and changed both by calling
        /// threads and by the worker.
        /// </summary>
        private TSBool _backgroundThreadWriting;
        private TSBool _disposed;
        #endregion
    }
}
