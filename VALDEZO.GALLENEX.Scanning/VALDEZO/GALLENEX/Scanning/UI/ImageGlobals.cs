/*
 * Image rotation and single-image printing for the scanning UI. RotateImage rotates a file either
 * into a given output file or in place, where a temporary file replaces the original; in both
 * cases it picks an encoder that matches the image's format and falls back to JPEG.
 * ImagePrintDocument prints one image on one page: at physical size when it fits, turned a quarter
 * turn when only that fits, and otherwise shrunk in whichever orientation keeps it larger.
 */
using System;
using System.IO;
using System.Drawing.Imaging;
using System.Drawing;
using System.Drawing.Printing;
using VALDEZO.GALLENEX.Common;
using System.Runtime.InteropServices;

namespace VALDEZO.GALLENEX.Scanning.UI
{
    internal static class ImageGlobals
    {

        #region Image Functions
        /// <summary>
        /// The original is deleted and replaced only after the rotated copy is written, and by then
        /// the three-argument overload has disposed the source image, which releases the lock
        /// Image.FromFile holds. If anything fails first, the finally block removes the temporary
        /// file and the original stays as it was.
        /// </summary>
        internal static void RotateImage(string sourceImgFileName, bool clockwise)
        {
            string outputImageFileName = Path.GetTempFileName();
            try
            {
                RotateImage(sourceImgFileName, clockwise, outputImageFileName);

                File.Delete(sourceImgFileName);
                File.Move(outputImageFileName, sourceImgFileName);
            }
            finally
            {
                // Errors during cleanup are swallowed, so they cannot replace an exception already
                // propagating from the try block.
                try
                {
                    if (File.Exists(outputImageFileName))
                    { File.Delete(outputImageFileName); }
                }
                catch { }
            }
        }

        internal static void RotateImage(string sourceImgFileName, bool clockwise, string outputImageFileName)
        {
            using (Image sourceImg = Image.FromFile(sourceImgFileName))
            {
                RotateImage(sourceImg, clockwise, outputImageFileName);
            }
        }

        /// <summary>
        /// Scans the installed encoders once, keeping the one whose FormatID equals the source's
        /// raw format, plus the JPEG encoder for the fallback.
        /// </summary>
        private static void RotateImage(Image sourceImg, bool clockwise, string outputImageFileName)
        {
            ImageCodecInfo imageCodecInfo = null;
            ImageCodecInfo jpeg = null;
            ImageCodecInfo[] codecs = ImageCodecInfo.GetImageEncoders();
            foreach (ImageCodecInfo codec in codecs)
            {
                if (codec.FormatID == sourceImg.RawFormat.Guid)
                { imageCodecInfo = codec; }
                if (codec.FormatID == ImageFormat.Jpeg.Guid)
                { jpeg = codec; }
            }
            if (imageCodecInfo == null)
            { imageCodecInfo = jpeg; }

            // The fallback also takes this branch, so a source without its own encoder is written
            // as JPEG data. JPEG rotation is requested from the encoder at save time, not applied
            // to the pixels. Mono's GDI+ ignores that request, so there JPEG pixels are rotated
            // like any other format.
            if (imageCodecInfo == jpeg && Type.GetType("Mono.Runtime") == null)
            {
                int parameterCount = 1;
                EncoderParameters parameters = new EncoderParameters(parameterCount);
                // In both branches, clockwise means a 90 degree turn and counter-clockwise means
                // 270 degrees.
                if (clockwise)
                { parameters.Param[0] = new EncoderParameter(Encoder.Transformation, (long)EncoderValue.TransformRotate90); }
                else
                { parameters.Param[0] = new EncoderParameter(Encoder.Transformation, (long)EncoderValue.TransformRotate270); }
                sourceImg.Save(outputImageFileName, imageCodecInfo, parameters);
            }
            else
            {
                if (clockwise)
                { sourceImg.RotateFlip(RotateFlipType.Rotate90FlipNone); }
                else
                { sourceImg.RotateFlip(RotateFlipType.Rotate270FlipNone); }
                sourceImg.Save(outputImageFileName, imageCodecInfo, null);
            }
        }
        #endregion
    }

    /// <summary>
    /// Every call to OnPrintPage sets HasMorePages to false, so a print job has a single page.
    /// </summary>
    internal class ImagePrintDocument : PrintDocument
    {
        public Image ImageToPrint;

        public ImagePrintDocument()
        { }

        public ImagePrintDocument(Image imageToPrint)
            : this(null, imageToPrint)
        { }

        /// <summary>
        /// A null or empty name leaves the PrintDocument's default DocumentName in place.
        /// </summary>
        public ImagePrintDocument(string documentName, Image imageToPrint)
        {
            if (!String.IsNullOrEmpty(documentName))
            { this.DocumentName = documentName; }
            this.ImageToPrint = imageToPrint;
        }

        #region Printing Support
        protected override void OnPrintPage(PrintPageEventArgs e)
        {
            base.OnPrintPage(e);
            if (ImageToPrint != null)
            {
                // Change the PageUnit from Display to Inch.
                e.Graphics.PageUnit = GraphicsUnit.Inch;

                // The Graphics unit is inches, while PrintableArea and PageBounds are in
                // hundredths of an inch, hence the division by 100: a width of 800 becomes 8
                // inches. The image size in inches is pixels over DPI, so 2550 px at 300 DPI is
                // 8.5 in.
                RectangleF printableArea = e.PageSettings.PrintableArea;
                // Mono reports no printable area; the whole page stands in for it there.
                if (printableArea.IsEmpty)
                    printableArea = e.PageBounds;
                RectangleF pageBounds = new RectangleF(printableArea.X / 100, printableArea.Y / 100,
                    printableArea.Width / 100, printableArea.Height / 100);
                SizeF bmSize = new SizeF(ImageToPrint.Width / (float)ImageToPrint.HorizontalResolution,
                    ImageToPrint.Height / (float)ImageToPrint.VerticalResolution);

                // The cases are checked in order: unscaled if the image fits as it is, unscaled
                // but turned 90 degrees if it fits that way, and scaled otherwise.
                if (bmSize.Width <= pageBounds.Width && bmSize.Height <= pageBounds.Height)
                {
                    // image fits on page 
                    DrawImageUnscaled(e.Graphics, ImageToPrint, (int)pageBounds.X, (int)pageBounds.Y);
                }
                else if (bmSize.Height <= pageBounds.Width && bmSize.Width <= pageBounds.Height)
                {
                    // rotate image to fit on page
                    using (Image rotatedImage = ImageToPrint.Clone() as Image)
                    {
                        rotatedImage.RotateFlip(RotateFlipType.Rotate90FlipNone);
                        DrawImageUnscaled(e.Graphics, rotatedImage, (int)pageBounds.X, (int)pageBounds.Y);
                    }
                }
                else
                {
                    // Each factor is the largest scale at which that orientation fits, and the
                    // larger factor wins. A 12 x 9 in. image on an 8 x 10 in. area gives 0.667
                    // upright and min(8/9, 10/12) = 0.833 turned, so it is rotated and drawn at
                    // 83.3%.
                    float percentNormal = GetScaleFactor(bmSize, pageBounds.Size);
                    float percentRotated = GetScaleFactor(ReverseSize(bmSize), pageBounds.Size);
                    if (percentNormal >= percentRotated)
                    {
                        // scale image to fit on page
                        DrawImageUnscaled(e.Graphics, ScaleByPercent(ImageToPrint, percentNormal), (int)pageBounds.X, (int)pageBounds.Y);
                    }
                    else
                    {
                        // rotate and scale image to fit on page
                        using (Image rotatedImage = ImageToPrint.Clone() as Image)
                        {
                            rotatedImage.RotateFlip(RotateFlipType.Rotate90FlipNone);
                            DrawImageUnscaled(e.Graphics, ScaleByPercent(rotatedImage, percentRotated), (int)pageBounds.X, (int)pageBounds.Y);
                        }
                    }
                }
            }
            //Indicate that there are no more pages
            e.HasMorePages = false;
        }

        /// <summary>
        /// Draws the image at its physical size (pixels / DPI) at x, y on a page measured in inches, as
        /// Graphics.DrawImageUnscaled does on Windows; Mono's GDI+ there takes a pixel for an inch.
        /// </summary>
        private static void DrawImageUnscaled(Graphics graphics, Image image, int x, int y)
        {
            // Width and height in inches are pixel counts over DPI, so this only gives the
            // physical size once the page unit has been set to inches.
            graphics.DrawImage(image, new RectangleF(x, y, image.Width / image.HorizontalResolution, image.Height / image.VerticalResolution));
        }

        /// <summary>
        /// percent is a factor, not a percentage, so 0.5 halves each side. The new 24-bit bitmap
        /// keeps the source DPI, so its printed size shrinks by the same factor.
        /// </summary>
        private static Image ScaleByPercent(Image imgPhoto, float percent)
        {
            int sourceWidth = imgPhoto.Width;
            int sourceHeight = imgPhoto.Height;
            int sourceX = 0;
            int sourceY = 0;

            int destX = 0;
            int destY = 0;
            int destWidth = (int)(sourceWidth * percent);
            int destHeight = (int)(sourceHeight * percent);

            Bitmap bmPhoto = new Bitmap(destWidth, destHeight, PixelFormat.Format24bppRgb);
            bmPhoto.SetResolution(imgPhoto.HorizontalResolution, imgPhoto.VerticalResolution);

            Graphics grPhoto = Graphics.FromImage(bmPhoto);
            grPhoto.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic;
            grPhoto.DrawImage(imgPhoto,
                new Rectangle(destX, destY, destWidth, destHeight),
                new Rectangle(sourceX, sourceY, sourceWidth, sourceHeight),
                GraphicsUnit.Pixel);
            grPhoto.Dispose();
            return bmPhoto;
        }

        /// <summary>
        /// Returns the smaller of the width and height ratios, so the scaled size fits both ways;
        /// 10 x 5 into 8 x 10 gives min(0.8, 2) = 0.8.
        /// </summary>
        private static float GetScaleFactor(SizeF fromSize, SizeF toSize)
        {
            float scalex = (float)toSize.Width / (float)fromSize.Width;
            float scaley = (float)toSize.Height / (float)fromSize.Height;
            return Math.Min(scalex, scaley);
        }

        // swap width and height
        private static Size ReverseSize(Size size)
        {
            return new Size(size.Height, size.Width);
        }
        // swap width and height
        private static SizeF ReverseSize(SizeF size)
        {
            return new SizeF(size.Height, size.Width);
        }

        private static SizeF ScaleSize(Size size, float scale)
        {
            return new SizeF(scale * size.Width, scale * size.Height);
        }
        private static SizeF ScaleSize(SizeF size, float scale)
        {
            return new SizeF(scale * (float)size.Width, scale * (float)size.Height);
        }
        #endregion

    }
}
