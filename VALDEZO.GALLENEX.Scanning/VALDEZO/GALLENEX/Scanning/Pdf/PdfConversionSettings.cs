/*
 * Holds the settings for turning PDF pages into images with Ghostscript and builds its
 * command-line arguments. The fields are persisted in a fixed order by OnSerialize and read back
 * in the same order by OnDeserialize. ImageConversionType chooses both the output device in
 * CreateArgumentString and the file extension in ImageConversionExtension, so the two switches
 * must be kept in step. Setters validate their values, but deserialization assigns the fields
 * directly.
 */
using System;
using System.IO;
using ELBEFEN.Dravimex.Coms.Serialization;
using ELBEFEN.Dravimex.Coms.ObjectModel;

namespace VALDEZO.GALLENEX.Scanning.Pdf
{
	public class PdfConversionSettings : VersionSerializableObject
	{
		/// <summary>
		/// May be null or relative; PathToGSExecutable resolves it.
		/// </summary>
		private string _pathToGSExe;
		private int _textAlphaBits = 1;
		private int _graphicsAlphaBits = 1;
		private int _resolution = 200;
		private int _jpegQuality = 50;
		/// <summary>
		/// Defaults to PNGGrayscale, the first enum member.
		/// </summary>
		public ImageConversionTypes ImageConversionType;

		/// <summary>
		/// Field order here must match OnDeserialize exactly; adding a field means changing both
		/// methods in the same position.
		/// </summary>
		protected override void OnSerialize( SerializationWriter writer, object state )
		{
			base.OnSerialize( writer, state );
			writer.WriteString( _pathToGSExe );
			writer.WriteEnumValue( ImageConversionType );
			writer.WritePositiveInteger( _textAlphaBits );
			writer.WritePositiveInteger( _graphicsAlphaBits );
			writer.WritePositiveInteger( _resolution );
			writer.WritePositiveInteger( _jpegQuality );
		}

		protected override void OnDeserialize( SerializationReader reader, object state )
		{
			base.OnDeserialize( reader, state );
			_pathToGSExe = reader.ReadString();
			ImageConversionType = reader.ReadEnumValue<ImageConversionTypes>();
			_textAlphaBits = reader.ReadPositiveInteger();
			_graphicsAlphaBits = reader.ReadPositiveInteger();
			_resolution = reader.ReadPositiveInteger();
			_jpegQuality = reader.ReadPositiveInteger();
		}

		/// <summary>
		/// Copies the fields directly, so no setter validation runs.
		/// </summary>
		public PdfConversionSettings Clone()
		{
			PdfConversionSettings s = new PdfConversionSettings();
			s._pathToGSExe = _pathToGSExe;
			s.ImageConversionType = ImageConversionType;
			s._textAlphaBits = _textAlphaBits;
			s._graphicsAlphaBits = _graphicsAlphaBits;
			s._resolution = _resolution;
			s._jpegQuality = _jpegQuality;
			return s;
		}

		/// <summary>
		/// Gets the path to the executable as it was constructed.
		/// </summary>
		internal string InternalPathToGSExecutable { get { return _pathToGSExe; } }

		/// <summary>
		/// An empty setting falls back to the bundled relative path. Any path starting with "." is
		/// resolved against the scanning base path, e.g. null gives
		/// &lt;BasePath&gt;\Ghostscript\gswin32c.exe as a full path.
		/// </summary>
		public string PathToGSExecutable
		{
			get
			{
				string gspath = _pathToGSExe;
				if( string.IsNullOrEmpty( gspath ) )
					gspath = ".\\Ghostscript\\gswin32c.exe";

				if( gspath.StartsWith( "." ) )
					return Path.GetFullPath( Path.Combine( Scanning.Config.BasePath, gspath ) );
				
				return gspath;
			}
			set { _pathToGSExe = value; }
		}

		/// <summary>
		/// Catches the exceptions that a malformed path can raise from path resolution, and reports
		/// them as invalid.
		/// </summary>
		public bool IsPathToGSExecutableValid
		{
			get
			{
				try
				{
					return File.Exists( PathToGSExecutable );
				}
				catch {}
				return false;
			}
		}

		public int TextAlphaBits
		{
			get { return _textAlphaBits; }
			set 
			{
				ValidateAlphaBits( value );
				_textAlphaBits = value;
			}
		}

		public int GraphicsAlphaBits
		{
			get { return _graphicsAlphaBits; }
			set
			{
				ValidateAlphaBits( value );
				_graphicsAlphaBits = value;
			}
		}

		/// <summary>
		/// 1, 2 and 4 are the only values Ghostscript accepts for its anti-aliasing bit options.
		/// </summary>
		private void ValidateAlphaBits(int value)
		{
			if( value != 1 && value != 2 && value != 4 )
				throw new ArgumentException( "The alpha bits value must be 1, 2 or 4." );
		}

		public int Resolution
		{
			get{ return _resolution; }
			set
			{
				// Zero is accepted; only negative values are rejected.
				if( value < 0 )
					throw new ArgumentException( "Invalid value for resolution." );
				_resolution = value;
			}
		}

		public int JpegQuality 
		{
			get { return _jpegQuality; }
			set 
			{
				// The range is inclusive, so 0 and 100 are both allowed.
				if( value < 0 || value > 100 )
					throw new ArgumentException( "Jpeg Quality must be a value between 0 and 100." );
				_jpegQuality = value; 
			}
		}

		public bool IsJpegConversionType
		{
			get
			{
				switch( ImageConversionType )
				{
					case ImageConversionTypes.JPEG:
					case ImageConversionTypes.JPEGGrayscale:
						return true;
					default:
						return false;
				}
			}
		}

		public string ImageConversionExtension
		{
			get
			{
				switch( ImageConversionType )
				{
					case ImageConversionTypes.BMPGrayscale:
					case ImageConversionTypes.BMPMono:
					case ImageConversionTypes.BMP16Bit:
					case ImageConversionTypes.BMP256Colors:
						return ".bmp";
					case ImageConversionTypes.JPEG:
					case ImageConversionTypes.JPEGGrayscale:
						return ".jpg";
					case ImageConversionTypes.PNGGrayscale:
					case ImageConversionTypes.PNG24BitRGB:
					case ImageConversionTypes.PNG8Bit256Color:
					case ImageConversionTypes.PNG8Bit16Color:
					case ImageConversionTypes.PNG8BitMono:
					case ImageConversionTypes.PNG32BitRGBA:
						return ".png";
					case ImageConversionTypes.TiffGrayscale:
					case ImageConversionTypes.Tiff12BitRGB:
					case ImageConversionTypes.Tiff24BitRGB:
						return ".tif";
					default:
						throw new ApplicationException( "Invalid conversion type in settings: " + ImageConversionType.ToString() );
				}
			}
		}

		/// <summary>
		/// With JPEG, default values, "a.pdf" and "a.jpg", this gives: -sDEVICE=jpeg -r200
		/// -dTextAlphaBits=1 -dGraphicsAlphaBits=1 -dJPEGQ=50 -o "a.jpg" "a.pdf". -dJPEGQ is passed
		/// for every device. Paths are quoted to allow spaces.
		/// </summary>
		public string CreateArgumentString( string pdfFile, string outputFileName )
		{
			string arg = null;
			switch( ImageConversionType )
			{
				case ImageConversionTypes.BMP16Bit: arg = "bmp16"; break;
				case ImageConversionTypes.BMP256Colors: arg = "bmp256"; break;
				case ImageConversionTypes.BMPGrayscale: arg = "bmpgray"; break;
				case ImageConversionTypes.BMPMono: arg = "bmpmono"; break;
				case ImageConversionTypes.JPEG: arg = "jpeg"; break;
				case ImageConversionTypes.JPEGGrayscale: arg = "jpeggray"; break;
				case ImageConversionTypes.PNG24BitRGB: arg = "png16m"; break;
				case ImageConversionTypes.PNG32BitRGBA: arg = "pngalpha"; break;
				case ImageConversionTypes.PNG8Bit16Color: arg = "png16"; break;
				case ImageConversionTypes.PNG8Bit256Color: arg = "png256"; break;
				case ImageConversionTypes.PNG8BitMono: arg = "pngmono"; break;
				case ImageConversionTypes.PNGGrayscale: arg = "pnggray"; break;
				case ImageConversionTypes.Tiff12BitRGB: arg = "tiff12nc"; break;
				case ImageConversionTypes.Tiff24BitRGB: arg = "tiff24nc"; break;
				case ImageConversionTypes.TiffGrayscale: arg = "tiffgray"; break;
				default:
					throw new ApplicationException( "Invalid conversion type in settings: " + ImageConversionType.ToString() );
			}

			string argString = string.Format( @"-sDEVICE={0} -r{1} -dTextAlphaBits={2} -dGraphicsAlphaBits={3} -dJPEGQ={4} -o ""{5}"" ""{6}""",
				arg, Resolution, TextAlphaBits, GraphicsAlphaBits, JpegQuality, outputFileName, pdfFile );

			return argString;
		}

		protected override int CurrentImplementationVersion { get { return 1; } }
		protected override bool UseCurrentVersionAfterDeserialize { get { return true; } }

		public enum ImageConversionTypes
		{
			PNGGrayscale,
			PNG24BitRGB,
			PNG8Bit256Color,
			PNG8Bit16Color,
			PNG8BitMono,
			PNG32BitRGBA,
			JPEG,
			JPEGGrayscale,
			TiffGrayscale,
			Tiff12BitRGB,
			Tiff24BitRGB,
			BMPGrayscale,
			BMPMono,
			BMP16Bit,
			BMP256Colors
		}
	}
}
