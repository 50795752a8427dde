/*
 * Static helpers for the scanning code that load, rename, convert and split image files and build
 * relative paths. Images are read through ImageFromFile, which sets 96 DPI on a bitmap that
 * reports no resolution, and the JPEG converters read through it and then save with a GDI+ encoder
 * found by MIME type. File extensions come from JpegExtension and the two GetImageExtension
 * overloads: one takes a TWAIN source format and the other takes a loaded image's raw format.
 * ExpandMultipageImage writes each page of a multi-page file next to the source and then deletes
 * the source.
 */
using System;
using System.Collections.Generic;

namespace VALDEZO.GALLENEX.Scanning
{
    using System;
    using System.IO;
    using System.Collections.Generic;
    using System.Drawing.Imaging;
    using System.Windows.Forms;
    using System.Drawing;
    using System.Collections.Specialized;
    using ELBEFEN.Dravimex.Config;
    using VALDEZO.GALLENEX.Scanning.UI;

    internal static class Globals
    {
        /// <summary>
        /// Every JPEG path here uses this one spelling, including the TWAIN and raw-format
        /// mappings, IsJpegFile and the converters, so these helpers recognise '.jpeg' files but
        /// never produce them.
        /// </summary>
        public const string JpegExtension = ".jpg";

        #region Image Functions
        /// <summary>
        /// Opening with FileShare.ReadWrite lets other processes keep reading and writing the file
        /// while it loads. Setting 96 DPI stops later pixel-over-DPI divisions, such as the inch
        /// sizes used for printing, from dividing by zero.
        /// </summary>
        public static Image ImageFromFile(string filePath)
        {
            // Image.FromFile(..) puts a lock on the file, blocking other processes from using the file.
            // This function gets around the lock by opening a stream into the file and then releasing it once the image is loaded.
            using (FileStream stream = System.IO.File.Open(filePath, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.ReadWrite))
            {
                Image image = Image.FromStream(stream);
                // Mono's GDI+ reports 0 DPI for an image that does not store it, where Windows' reports 96.
                if (image is Bitmap && (image.HorizontalResolution <= 0 || image.VerticalResolution <= 0))
                    ((Bitmap)image).SetResolution(96, 96);
                return image;
            }
        }

        /// <summary>
        /// Only the last extension is swapped, so 'C:\scans\a.b.png' with '.jpg' gives
        /// 'C:\scans\a.b.jpg'. A bare name such as 'scan.bmp' has no directory part, so it skips
        /// Path.Combine and comes back as 'scan.jpg'.
        /// </summary>
        public static string ReplaceExtension(string filePath, string newExtension)
        {
            // do not use Path.ChangeExtension(..), because it is flawed: it truncates the file's name if it contains periods
            string directory = Path.GetDirectoryName(filePath);
            string fileName = Path.GetFileNameWithoutExtension(filePath) + newExtension;
            if (!String.IsNullOrEmpty(directory))
            { return Path.Combine(directory, fileName); }
            return fileName;
        }

        /// <summary>
        /// The JPEG is written beside the source under the same base name and its path is returned,
        /// while the source file is left in place.
        /// </summary>
        public static string ConvertFileToJpeg(string nonJpegFilePath, int compressionLevel)
        {
            // do not use Path.ChangeExtension(..), because it is flawed: it truncates the file's name if it contains periods
            string destinationFilePath = Globals.ReplaceExtension(nonJpegFilePath, JpegExtension);
            Globals.ConvertFileToJpeg(nonJpegFilePath, destinationFilePath, compressionLevel);
            return destinationFilePath;
        }

        /// <summary>
        /// The image is copied into a new Bitmap before saving, so the encoder works on a plain
        /// in-memory bitmap. compressionLevel goes to the GDI+ JPEG Quality parameter, which runs
        /// from 0 to 100, where a higher value means better quality and a larger file.
        /// </summary>
        public static void ConvertFileToJpeg(string nonJpegFilePath, string destinationFilePath, int compressionLevel)
        {
            using (Image image = Globals.ImageFromFile(nonJpegFilePath))
            using (Bitmap bitmap = new Bitmap(image))
            {
                EncoderParameters encoderParameters = new EncoderParameters(1);
                encoderParameters.Param[0] = new EncoderParameter(Encoder.Quality, (long)compressionLevel);
                bitmap.Save(destinationFilePath, Globals.GetEncoderInfo("image/jpeg"), encoderParameters);
            }
        }

        public static bool IsTiffFile(string imageFile)
        {
            string extension = Path.GetExtension(imageFile).ToLower();
            return (extension == ".tif" || extension == ".tiff");
        }

        public static bool IsJpegFile(string imageFile)
        {
            string extension = Path.GetExtension(imageFile).ToLower();
            return (extension == Globals.JpegExtension || extension == ".jpeg");
        }

        /// <summary>
        /// Both JPEG extensions (through IsJpegFile) and '.png' count as compressed, and like the
        /// other tests the match ignores case and reads no file content.
        /// </summary>
        public static bool IsCompressedFile(string imageFile)
        {
            string extension = Path.GetExtension(imageFile).ToLower();
            return (IsJpegFile(imageFile) || extension == ".png");
        }

        /// <summary>
        /// Maps a TWAIN transfer format to the extension used when saving it. JPEG, SPIFF and JPEG
        /// 2000 all become '.jpg', single-page and multi-page TIFF both become '.tif', and any
        /// format not listed falls back to '.bmp'.
        /// </summary>
        public static string GetImageExtension(Atalasoft.Twain.SourceImageFormat format)
        {
            switch (format)
            {
                case Atalasoft.Twain.SourceImageFormat.Bmp: return ".bmp";
                case Atalasoft.Twain.SourceImageFormat.Exif: return ".exif";
                case Atalasoft.Twain.SourceImageFormat.Fpx: return ".fpx";
                case Atalasoft.Twain.SourceImageFormat.Jpeg:
                case Atalasoft.Twain.SourceImageFormat.Spiff:
                case Atalasoft.Twain.SourceImageFormat.Jp2: return Globals.JpegExtension;
                case Atalasoft.Twain.SourceImageFormat.Pdf: return ".pdf";
                case Atalasoft.Twain.SourceImageFormat.Pict: return ".pict";
                case Atalasoft.Twain.SourceImageFormat.Png: return ".png";
                case Atalasoft.Twain.SourceImageFormat.Tiff:
                case Atalasoft.Twain.SourceImageFormat.TiffMulti: return ".tif";
                case Atalasoft.Twain.SourceImageFormat.Xbm: return ".xbm";
                default: return ".bmp";
            }
        }

        /// <summary>
        /// Compares the image's RawFormat GUID with each known ImageFormat in turn. MemoryBmp, the
        /// format of a bitmap built in memory, maps to '.bmp', and so does any format that is not
        /// recognised.
        /// </summary>
        public static string GetImageExtension(Image image)
        {
            if (image.RawFormat.Guid == ImageFormat.Bmp.Guid)
            { return ".bmp"; }
            if (image.RawFormat.Guid == ImageFormat.Emf.Guid)
            { return ".emf"; }
            if (image.RawFormat.Guid == ImageFormat.Exif.Guid)
            { return ".exif"; }
            if (image.RawFormat.Guid == ImageFormat.Gif.Guid)
            { return ".gif"; }
            if (image.RawFormat.Guid == ImageFormat.Icon.Guid)
            { return ".ico"; }
            if (image.RawFormat.Guid == ImageFormat.Jpeg.Guid)
            { return Globals.JpegExtension; }
            if (image.RawFormat.Guid == ImageFormat.MemoryBmp.Guid)
            { return ".bmp"; }
            if (image.RawFormat.Guid == ImageFormat.Png.Guid)
            { return ".png"; }
            if (image.RawFormat.Guid == ImageFormat.Tiff.Guid)
            { return ".tif"; }
            if (image.RawFormat.Guid == ImageFormat.Wmf.Guid)
            { return ".wmf"; }
            return ".bmp";
        }

        /// <summary>
        /// Does a linear search of the installed GDI+ encoders by exact MIME string and returns
        /// null when none matches.
        /// </summary>
        private static ImageCodecInfo GetEncoderInfo(string mimeType)
        {
            int j;
            ImageCodecInfo[] encoders = ImageCodecInfo.GetImageEncoders();
            for (j = 0; j < encoders.Length; ++j)
            {
                if (encoders[j].MimeType == mimeType)
                    return encoders[j];
            }
            return null;
        }


        /// <summary>
        /// Result of ExpandMultipageImage: when ImageExpanded is false the source was single-page,
        /// stays untouched and the list is empty; otherwise the list holds the page files in page
        /// order.
        /// </summary>
        public class MultipageImageExpansionInfo
        {
            public bool ImageExpanded;
            public List<string> ExpandedImageFileNames = new System.Collections.Generic.List<string>();
        }

        /// <summary>
        /// Image.FromFile keeps the source locked until it is disposed, so the delete comes only
        /// after the using block has closed it, and only when at least one page file was written.
        /// </summary>
        public static MultipageImageExpansionInfo ExpandMultipageImage(string sourceImageFile)
        {
            MultipageImageExpansionInfo info = new MultipageImageExpansionInfo();

            // if the specified image is a single-page image, return it unchanged
            using (Image img = Image.FromFile(sourceImageFile))
            {
                int frameCount = img.GetFrameCount(FrameDimension.Page);
                if (frameCount == 1)
                {
                    info.ImageExpanded = false;
                    return info;
                }

                // if the image is multi-page, expand each page into a separate file, and return these files
                info.ImageExpanded = true;
                for (int i = 0; i < frameCount; ++i)
                {
                    img.SelectActiveFrame(FrameDimension.Page, i);
                    using (Bitmap bmp = new Bitmap(img, img.Width, img.Height))
                    {
                        // Each page is named after the source with a three-digit, one-based
                        // suffix, so page 3 of 'C:\in\scan.tif' becomes 'C:\in\scan.003' plus the
                        // extension reported for the new bitmap.
                        string imageFileName = Path.Combine(Path.GetDirectoryName(sourceImageFile), string.Format("{0}.{1:000}{2}", Path.GetFileNameWithoutExtension(sourceImageFile), i + 1, Globals.GetImageExtension(bmp)));
                        bmp.Save(imageFileName);
                        info.ExpandedImageFileNames.Add(imageFileName);
                    }
                }
            }

            // if the expansion was successful yield the source file, delete it
            if (info.ImageExpanded && info.ExpandedImageFileNames.Count > 0)
            { System.IO.File.Delete(sourceImageFile); }

            // return the list of expanded files
            return info;
        }
        #endregion Image Functions

        #region Utility Functions
        /// <summary>
        /// Builds the path from fromDirectory to toPath by splitting both on the platform separator
        /// and comparing segments without regard to case. Paths on different roots, or with no
        /// leading segment in common, come back as toPath unchanged.
        /// </summary>
        public static string RelativePathTo(string fromDirectory, string toPath)
        {
            if (fromDirectory == null)
            { throw new ArgumentNullException("fromDirectory"); }
            if (toPath == null)
            { throw new ArgumentNullException("toPath"); }

            bool isRooted = Path.IsPathRooted(fromDirectory) && Path.IsPathRooted(toPath);

            if (isRooted)
            {
                // The roots are compared ignoring case, so 'C:\' and 'c:\' count as the same root.
                bool isDifferentRoot = string.Compare(Path.GetPathRoot(fromDirectory), Path.GetPathRoot(toPath), true) != 0;

                if (isDifferentRoot)
                { return toPath; }
            }

            StringCollection relativePath = new StringCollection();
            string[] fromDirectories = fromDirectory.Split(Path.DirectorySeparatorChar);
            string[] toDirectories = toPath.Split(Path.DirectorySeparatorChar);
            int length = Math.Min(fromDirectories.Length, toDirectories.Length);

            int lastCommonRoot = -1;

            // find common root
            for (int x = 0; x < length; x++)
            {
                // lastCommonRoot ends at the index of the last matching segment; for 'C:\a\b' and
                // 'C:\a\c\d.txt' it is 1, the index of 'a'.
                if (String.Compare(fromDirectories[x], toDirectories[x], true) != 0)
                    break;
                lastCommonRoot = x;
            }
            if (lastCommonRoot == -1)
                return toPath;

            // add relative folders in from path
            for (int x = lastCommonRoot + 1; x < fromDirectories.Length; x++)
                if (fromDirectories[x].Length > 0)
                    relativePath.Add("..");

            // add to folders to path
            for (int x = lastCommonRoot + 1; x < toDirectories.Length; x++)
                relativePath.Add(toDirectories[x]);

            // create relative path
            string[] relativeParts = new string[relativePath.Count];
            relativePath.CopyTo(relativeParts, 0);

            // Continuing the example, 'b' adds one '..' and then 'c' and 'd.txt' follow, giving
            // '..\c\d.txt'. An empty segment, left by a trailing separator on fromDirectory, adds
            // no '..'.
            string newPath = String.Join(Path.DirectorySeparatorChar.ToString(), relativeParts);

            // A result that does not begin with a dot gets an explicit current-directory prefix,
            // so going from 'C:\a' to 'C:\a\x.txt' yields '.\x.txt'.
            if (!newPath.StartsWith("."))
            { newPath = @".\" + newPath; }

            return newPath;
        }
        #endregion
    }
}
