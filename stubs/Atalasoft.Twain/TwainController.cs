// Stand-in for the TWAIN scanning library (see Acquisition.cs): the events of an acquisition.
using System;
using System.Drawing;

namespace Atalasoft.Twain
{
    public class TwainController
    {
        public event EventHandler AcquireFinished;
        public event EventHandler AcquireCanceled;
        public event EventHandler<AcquireEventArgs> ImageAcquired;
        public event EventHandler<FileTransferEventArgs> FileTransfer;
        public event EventHandler<AsynchronousExceptionEventArgs> TwainException;

        internal void OnAcquireFinished()
        {
            EventHandler handler = AcquireFinished;
            if (handler != null)
                handler(this, EventArgs.Empty);
        }

        internal void OnAcquireCanceled()
        {
            EventHandler handler = AcquireCanceled;
            if (handler != null)
                handler(this, EventArgs.Empty);
        }

        internal void OnImageAcquired(AcquireEventArgs e)
        {
            EventHandler<AcquireEventArgs> handler = ImageAcquired;
            if (handler != null)
                handler(this, e);
        }

        internal void OnFileTransfer(FileTransferEventArgs e)
        {
            EventHandler<FileTransferEventArgs> handler = FileTransfer;
            if (handler != null)
                handler(this, e);
        }

        internal void OnTwainException(Exception ex)
        {
            EventHandler<AsynchronousExceptionEventArgs> handler = TwainException;
            if (handler != null)
                handler(this, new AsynchronousExceptionEventArgs(ex));
        }
    }

    public class AcquireEventArgs : EventArgs
    {
        internal AcquireEventArgs(string fileName, Image image)
        {
            FileName = fileName;
            Image = image;
        }

        public bool CancelPending { get; set; }
        public string FileName { get; private set; }
        public Image Image { get; private set; }
    }

    public class FileTransferEventArgs : EventArgs
    {
        internal FileTransferEventArgs(SourceImageFormat fileFormat)
        {
            FileFormat = fileFormat;
        }

        public bool CancelPending { get; set; }
        public SourceImageFormat FileFormat { get; set; }
        public string FileName { get; set; }
    }

    public class AsynchronousExceptionEventArgs : EventArgs
    {
        internal AsynchronousExceptionEventArgs(Exception exception)
        {
            Exception = exception;
        }

        public Exception Exception { get; private set; }
    }
}
