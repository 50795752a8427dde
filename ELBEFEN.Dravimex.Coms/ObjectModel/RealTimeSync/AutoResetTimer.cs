namespace ELBEFEN.Dravimex.Coms.ObjectModel.RealTimeSync {
	using System;
	using System.Threading;

	/// <summary>
	/// One-shot timer that every Trigger re-arms, so the callback runs once, the interval after
	/// the last trigger. Callbacks never overlap.
	/// </summary>
	internal class AutoResetTimer {
		private readonly TimerCallback _callback;
		private readonly TimeSpan _interval;
		private readonly Timer _timer;
		private readonly object _callbackLock = new object();

		public AutoResetTimer(TimerCallback callback, TimeSpan interval) {
			_callback = callback;
			_interval = interval;
			_timer = new Timer(Elapsed, null, Timeout.Infinite, Timeout.Infinite);
		}

		public void Trigger() {
			_timer.Change(_interval, TimeSpan.FromMilliseconds(-1));
		}

		private void Elapsed(object state) {
			lock (_callbackLock) {
				_callback(state);
			}
		}
	}
}
