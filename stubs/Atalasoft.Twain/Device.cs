// Stand-in for the TWAIN scanning library (see Acquisition.cs): the scanner. Acquire transfers each image
// file of the page folder, in name order, as one page: FileTransfer asks for the target file name and
// format, the page is written there, ImageAcquired follows, then AcquireFinished (or AcquireCanceled when
// a handler sets CancelPending or the source is closed). Values the source does not support are refused
// by keeping the old value, as a TWAIN source does.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using System.Xml.Linq;

namespace Atalasoft.Twain
{
    public class Device
    {
        private static readonly string[] PageExtensions = { ".tif", ".tiff", ".jpg", ".jpeg", ".png", ".bmp" };
        private static readonly SourceImageFormat[] Formats =
            { SourceImageFormat.Tiff, SourceImageFormat.TiffMulti, SourceImageFormat.Jfif, SourceImageFormat.Png, SourceImageFormat.Bmp };
        private static readonly CompressionMode[] Compressions =
            { CompressionMode.Lzw, CompressionMode.Jpeg, CompressionMode.Png, CompressionMode.BitFields };

        private readonly TwainIdentity _identity;
        private readonly TwainController _controller = new TwainController();
        private readonly DocumentFeeder _feeder = new DocumentFeeder();
        private volatile TwainState _state = TwainState.SourceManagerOpen;
        private TwainTransferMethod _transferMethod = TwainTransferMethod.TWSX_FILE;
        private SourceImageFormat _fileFormat = SourceImageFormat.Bmp;
        private CompressionMode _compression = CompressionMode.BitFields;
        private TwainResolution _resolution = new TwainResolution(200, 200);

        internal Device(string productName)
        {
            _identity = new TwainIdentity(productName);
            TransferCount = -1;
            JpegQuality = 75;
        }

        public TwainIdentity Identity { get { return _identity; } }
        public TwainState State { get { return _state; } }
        public TwainController Controller { get { return _controller; } }
        public DocumentFeeder DocumentFeeder { get { return _feeder; } }

        /// <summary>
        /// AutoScan, HideInterface, Caption, DisplayProgressIndicator and DuplexEnabled are only
        /// stored in this stub and change nothing, while a real TWAIN source acts on them, for
        /// example by showing or hiding its own dialog and by scanning both sides of a sheet.
        /// </summary>
        public bool AutoScan { get; set; }
        /// <summary>The most pages one Acquire transfers; -1 for all of them.</summary>
        public int TransferCount { get; set; }
        public bool HideInterface { get; set; }
        public string Caption { get; set; }
        public bool ModalAcquire { get; set; }
        public bool DisplayProgressIndicator { get; set; }
        public bool DuplexEnabled { get; set; }
        public int JpegQuality { get; set; }

        /// <summary>Its own settings dialog can be shown without scanning.</summary>
        public bool EnableInterfaceOnly { get { return true; } }

        /// <summary>The source feeds one side of each sheet.</summary>
        public DuplexMode Duplex { get { return DuplexMode.None; } }

        public TwainTransferMethod TransferMethod
        {
            get { return _transferMethod; }
            // This stub keeps only file transfer, while TWAIN sources also offer native and memory
            // transfer.
            set { if (value == TwainTransferMethod.TWSX_FILE) _transferMethod = value; }
        }

        public SourceImageFormat FileFormat
        {
            get { return _fileFormat; }
            set { if (Formats.Contains(value)) _fileFormat = value; }
        }

        public CompressionMode Compression
        {
            get { return _compression; }
            // The value is kept, but WritePage never applies it, unlike a TWAIN file transfer,
            // whose file is compressed by this setting.
            set { if (Compressions.Contains(value)) _compression = value; }
        }

        public TwainResolution Resolution
        {
            get { return _resolution; }
            set { _resolution = value; }
        }

        /// <summary>An open source reports Source_Enabled, the state the program checks for.</summary>
        public void Open()
        {
            if (_state < TwainState.Source_Enabled)
                _state = TwainState.Source_Enabled;
        }

        /// <summary>Closing ends a running acquisition, which then raises AcquireCanceled.</summary>
        public void Close()
        {
            _state = TwainState.SourceManagerOpen;
        }

        /// <summary>Shows the source's settings dialog; true when it was closed with OK.</summary>
        public bool ShowUserInterface()
        {
            RequireOpen();
            // The dialog is this stub's own and sets only the resolution, while a TWAIN source
            // shows its driver's settings dialog.
            using (SettingsDialog dialog = new SettingsDialog(_identity.ProductName, Acquisition.GetPageFolder(), _resolution.X))
            {
                if (dialog.ShowDialog() != DialogResult.OK)
                    return false;
                _resolution = new TwainResolution(dialog.Resolution, dialog.Resolution);
                return true;
            }
        }

        public void SaveParameters(Stream stream)
        {
            new XElement("Parameters",
                new XAttribute("ResolutionX", _resolution.X.ToString(CultureInfo.InvariantCulture)),
                new XAttribute("ResolutionY", _resolution.Y.ToString(CultureInfo.InvariantCulture)),
                new XAttribute("JpegQuality", JpegQuality)).Save(stream);
        }

        public void LoadParameters(Stream stream)
        {
            LoadXmlParameters(stream);
        }

        public void LoadXmlParameters(Stream stream)
        {
            XElement parameters = XElement.Load(stream);
            _resolution = new TwainResolution(
                float.Parse((string)parameters.Attribute("ResolutionX"), CultureInfo.InvariantCulture),
                float.Parse((string)parameters.Attribute("ResolutionY"), CultureInfo.InvariantCulture));
            JpegQuality = (int)parameters.Attribute("JpegQuality");
        }

        /// <summary>
        /// Starts the transfer of the folder's pages. With ModalAcquire false it returns at once and the
        /// events come from another thread.
        /// </summary>
        public void Acquire()
        {
            RequireOpen();
            string folder = Acquisition.GetPageFolder();
            if (folder == null || !Directory.Exists(folder))
                throw new InvalidOperationException(string.Format(
                    "The scanner has no pages: set {0} or the setting {1} to a folder of images (now: {2}).",
                    Acquisition.FolderVariable, Acquisition.FolderSetting, folder ?? "not set"));

            List<string> pages = Directory.GetFiles(folder)
                .Where(f => PageExtensions.Contains(Path.GetExtension(f).ToLowerInvariant()))
                .OrderBy(f => f, StringComparer.Ordinal).ToList();
            if (ModalAcquire)
            {
                Transfer(pages);
            }
            else
            {
                Thread thread = new Thread(() => Transfer(pages));
                thread.IsBackground = true;
                thread.Start();
            }
        }

        private void RequireOpen()
        {
            if (_state < TwainState.Source_Enabled)
                throw new InvalidOperationException("The source is not open.");
        }

        private void Transfer(List<string> pages)
        {
            try
            {
                int count = 0;
                foreach (string page in pages)
                {
                    if (TransferCount >= 0 && count >= TransferCount)
                        break;
                    if (_state < TwainState.Source_Enabled)
                    {
                        _controller.OnAcquireCanceled();
                        return;
                    }
                    _state = TwainState.DataTransferReady;

                    FileTransferEventArgs transfer = new FileTransferEventArgs(_fileFormat);
                    _controller.OnFileTransfer(transfer);
                    if (transfer.CancelPending)
                    {
                        EndTransfer(true);
                        return;
                    }

                    AcquireEventArgs acquired;
                    if (string.IsNullOrEmpty(transfer.FileName))
                    {
                        acquired = new AcquireEventArgs(null, LoadPage(page));
                    }
                    else
                    {
                        WritePage(page, transfer.FileName, transfer.FileFormat);
                        acquired = new AcquireEventArgs(transfer.FileName, null);
                    }
                    _controller.OnImageAcquired(acquired);
                    if (acquired.CancelPending)
                    {
                        EndTransfer(true);
                        return;
                    }
                    count++;
                }
                EndTransfer(false);
            }
            catch (Exception ex)
            {
                if (_state > TwainState.Source_Enabled)
                    _state = TwainState.Source_Enabled;
                _controller.OnTwainException(ex);
            }
        }

        private void EndTransfer(bool canceled)
        {
            if (_state > TwainState.Source_Enabled)
                _state = TwainState.Source_Enabled;
            if (canceled)
                _controller.OnAcquireCanceled();
            else
                _controller.OnAcquireFinished();
        }

        private static Image LoadPage(string page)
        {
            return Image.FromStream(new MemoryStream(File.ReadAllBytes(page)));
        }

        private void WritePage(string page, string fileName, SourceImageFormat format)
        {
            string mimeType;
            EncoderParameters parameters = new EncoderParameters(1);
            switch (format)
            {
                case SourceImageFormat.Tiff:
                case SourceImageFormat.TiffMulti:
                    mimeType = "image/tiff";
                    parameters = null;
                    break;
                case SourceImageFormat.Jfif:
                    mimeType = "image/jpeg";
                    parameters.Param[0] = new EncoderParameter(System.Drawing.Imaging.Encoder.Quality, (long)JpegQuality);
                    break;
                case SourceImageFormat.Png:
                    mimeType = "image/png";
                    parameters = null;
                    break;
                case SourceImageFormat.Bmp:
                    mimeType = "image/bmp";
                    parameters = null;
                    break;
                default:
                    throw new NotSupportedException("The source cannot write " + format + " files.");
            }
            ImageCodecInfo codec = ImageCodecInfo.GetImageEncoders().First(c => c.MimeType == mimeType);
            using (Image source = LoadPage(page))
            using (Bitmap bitmap = new Bitmap(source))
            {
                // Only the resolution tag changes here, and the pixels stay those of the image
                // file, whereas a scanner samples the page at the set resolution.
                bitmap.SetResolution(_resolution.X, _resolution.Y);
                bitmap.Save(fileName, codec, parameters);
            }
        }
    }
}
