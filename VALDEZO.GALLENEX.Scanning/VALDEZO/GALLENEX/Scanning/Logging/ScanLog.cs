/*
 * Provides one process-wide ScanLog, created lazily the first time Instance is read.
 */
using ELBEFEN.Dravimex.Logging;
using ELBEFEN.Dravimex.Config;

namespace VALDEZO.GALLENEX.Scanning.Logging 
{
	[ConfigObject("Scan Log")]
	internal class ScanLog : Log
	{
        private static readonly object _lock = new object();
		private static ScanLog _scanLog;
		public static ScanLog Instance
		{
			get
			{
				// The outer test skips the lock once the instance exists, and the inner test stops
				// a thread that waited on the lock from creating a second instance.
				if (_scanLog == null)
				{
                    lock (_lock)
                    {
                        if (_scanLog == null)
                        {
                            System.Threading.Interlocked.Exchange(ref _scanLog, new ScanLog());
                        }
                    }
				}

				return _scanLog;
			}
		}			
	}
}
