// Stand-in for the TWAIN scanning library (see Acquisition.cs): the values the program names.
namespace Atalasoft.Twain
{
    /// <summary>File formats, numbered as TWAIN's ICAP_IMAGEFILEFORMAT; Jpeg is Jfif.</summary>
    public enum SourceImageFormat
    {
        Tiff = 0,
        Pict = 1,
        Bmp = 2,
        Xbm = 3,
        Jfif = 4,
        Jpeg = Jfif,
        Fpx = 5,
        TiffMulti = 6,
        Png = 7,
        Spiff = 8,
        Exif = 9,
        Pdf = 10,
        Jp2 = 11,
    }

    public enum TwainTransferMethod
    {
        TWSX_FILE = 1,
        TWSX_FILE2 = 3,
    }

    public enum CompressionMode
    {
        Group3_2D = 3,
        Group4 = 5,
        Jpeg = 6,
        Lzw = 7,
        Jbig = 8,
        Png = 9,
        BitFields = 12,
    }

    public enum DuplexMode
    {
        None = 0,
        OnePass = 1,
        TwoPass = 2,
    }

    /// <summary>TWAIN session states: closed, open (enabled) and transferring.</summary>
    public enum TwainState
    {
        SourceManagerOpen = 3,
        Source_Enabled = 5,
        DataTransferReady = 6,
    }
}
