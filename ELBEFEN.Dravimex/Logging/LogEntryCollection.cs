using System;
using System.Collections.ObjectModel;

namespace ELBEFEN.Dravimex.Logging
{
    /// <summary>
    /// Log entries in the order they were added. Add and Clear raise nothing; a batch of changes is
    /// announced with one call to SignalChanges, which raises Changed.
    /// </summary>
    public class LogEntryCollection : Collection<LogEntry>
    {
        public event EventHandler Changed;

        public void SignalChanges()
        {
            if ( this.Changed != null )
                this.Changed( this, EventArgs.Empty );
        }
    }
}
