/*
 * Makes sure a TWAIN device is open for the lifetime of a using block. It opens the device only
 * when it is not already in Source_Enabled or DataTransferReady. Dispose closes it only if this
 * instance opened it, so a device that was already open stays open.
 */
using System;
using Atalasoft.Twain;
using VALDEZO.GALLENEX.Scanning.Logging;
using ELBEFEN.Dravimex.Logging;

namespace VALDEZO.GALLENEX.Scanning
{
	internal class ScannerOpenState : IDisposable
	{
		private static ScanLog ScanLog { get { return ScanLog.Instance; } }
        static readonly Category LogCategory = Category.Create( "Scan Form", "Scanner State" );

		private Atalasoft.Twain.Device _device;
		private bool _closeDevice;

		public ScannerOpenState( Atalasoft.Twain.Device device )
		{
			if( device.State != TwainState.DataTransferReady &&
				device.State != TwainState.Source_Enabled )
			{
				ScanLog.Write( LogCategory, string.Format( "ScannerState: Open {0}", device.State ) );
				device.Open();
				_closeDevice = true;
			}

			_device = device;
		}

		public void Dispose()
		{
			if( _device != null && _closeDevice )
			{
				ScanLog.Write( LogCategory, "ScannerState: Close" );
				_device.Close();
			}
			// Clearing the device makes a second Dispose call a no-op.
			_device = null;
		}
	}
}
