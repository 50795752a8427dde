using System;
using System.Diagnostics;
using System.IO;
using System.Threading;
using System.Windows.Forms;

namespace ELBEFEN.Dravimex.Logging.UI
{
	/// <summary>
	/// Reads the entries of one log on a pool thread: the rolled files oldest first, then the
	/// current file. Entries are appended to LogEntries under Lock(); NewEntriesRead and
	/// ReadingFinished are raised on the owner's UI thread.
	/// </summary>
	internal class LogEntryProvider
	{
		/// <summary>
		/// How often, at most, NewEntriesRead is raised while a log is read.
		/// </summary>
		private const int SignalIntervalMilliseconds = 250;

		private readonly LogInfo _log;
		private readonly Control _owner;
		private readonly LogEntryCollection _entries = new LogEntryCollection();
		private readonly object _sync = new object();
		private TSBool _readingStarted;

		public event EventHandler NewEntriesRead;
		public event EventHandler ReadingFinished;

		public LogEntryProvider(LogInfo log, LogTreeView owner)
		{
			this._log = log;
			this._owner = owner;
		}

		public LogInfo LogInfo
		{
			get { return this._log; }
		}

		public bool ReadingStarted
		{
			get { return this._readingStarted.Value; }
		}

		/// <summary>
		/// Entries read so far. Take Lock() while reading or changing it.
		/// </summary>
		public LogEntryCollection LogEntries
		{
			get { return this._entries; }
		}

		public IDisposable Lock()
		{
			Monitor.Enter(this._sync);
			return new LockReleaser(this._sync);
		}

		/// <summary>
		/// Starts reading once. The events need the owner's window handle, so reading waits until
		/// the owner has one.
		/// </summary>
		public void BeginRead()
		{
			if (!this._readingStarted.ToggleValue(true))
				return;

			if (this._owner.IsHandleCreated)
				this.QueueRead();
			else
				this._owner.HandleCreated += new EventHandler(_owner_HandleCreated);
		}

		private void _owner_HandleCreated(object sender, EventArgs e)
		{
			this._owner.HandleCreated -= new EventHandler(_owner_HandleCreated);
			this.QueueRead();
		}

		private void QueueRead()
		{
			ThreadPool.QueueUserWorkItem(this.ReadBackground);
		}

		private void ReadBackground(object state)
		{
			try
			{
				FileInfo[] files = Log.GetRelatedLogFiles(this._log.LogFilePath);
				Array.Sort<FileInfo>(files, CompareAge);

				Stopwatch sinceSignal = Stopwatch.StartNew();
				foreach (FileInfo file in files)
				{
					if (!this.ReadFile(file.FullName, sinceSignal))
						return;
				}
				if (!this.ReadFile(this._log.LogFilePath, sinceSignal))
					return;
			}
			catch (Exception ex)
			{
				// The reading error is shown as the log's last entry.
				using (this.Lock())
				{
					this._entries.Add(new LogEntry(LogEntryTypes.Error, "Unable to read log", ex));
				}
			}
			this.Raise(true);
		}

		/// <summary>
		/// Appends the entries of one file. Returns false once the owner is gone.
		/// </summary>
		private bool ReadFile(string path, Stopwatch sinceSignal)
		{
			FileStream stream;
			try
			{
				// The log may be written to, rolled over or trimmed while it is read.
				stream = new FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite | FileShare.Delete);
			}
			catch (FileNotFoundException)
			{
				return true;
			}
			catch (DirectoryNotFoundException)
			{
				return true;
			}

			using (stream)
			using (StreamReader reader = new StreamReader(stream, Log.DefaultLogFileEncoding))
			{
				string line;
				while ((line = reader.ReadLine()) != null)
				{
					if (line.Length == 0)
						continue;

					LogEntry entry = new LogEntry(reader, line);
					// A line that does not parse already has the default category, under which
					// the tree files it.
					if (entry.Category == null)
						entry.Category = null;

					using (this.Lock())
					{
						this._entries.Add(entry);
					}

					if (sinceSignal.ElapsedMilliseconds >= SignalIntervalMilliseconds)
					{
						if (!this.Raise(false))
							return false;
						sinceSignal.Reset();
						sinceSignal.Start();
					}
				}
			}
			return true;
		}

		private static int CompareAge(FileInfo info1, FileInfo info2)
		{
			int result = info1.LastWriteTimeUtc.CompareTo(info2.LastWriteTimeUtc);
			if (result == 0)
				result = String.CompareOrdinal(info1.Name, info2.Name);
			return result;
		}

		/// <summary>
		/// Posts NewEntriesRead, or ReadingFinished when finished is set, to the owner's UI thread.
		/// The handlers are looked up there, so a handler removed in the meantime is not called.
		/// Returns false when the owner can no longer take it.
		/// </summary>
		private bool Raise(bool finished)
		{
			if (this._owner.IsDisposed || !this._owner.IsHandleCreated)
				return false;
			try
			{
				this._owner.BeginInvoke(new Action<bool>(this.OnEntriesRead), finished);
				return true;
			}
			catch (InvalidOperationException)
			{
				return false;
			}
		}

		private void OnEntriesRead(bool finished)
		{
			EventHandler handler = finished ? this.ReadingFinished : this.NewEntriesRead;
			if (handler != null)
				handler(this, EventArgs.Empty);
		}

		private sealed class LockReleaser : IDisposable
		{
			private object _sync;

			public LockReleaser(object sync)
			{
				this._sync = sync;
			}

			public void Dispose()
			{
				if (this._sync != null)
				{
					Monitor.Exit(this._sync);
					this._sync = null;
				}
			}
		}
	}
}
