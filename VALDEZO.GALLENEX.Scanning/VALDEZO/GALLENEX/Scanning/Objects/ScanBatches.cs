/*
 * Keeps scan batches as settings files under a per-database "Batches" folder, and their scanned
 * images under a per-database image cache. A batch is built in memory by Create, written by Save,
 * moved by ChangeDatabase, read back by LoadBatch or LoadBatchList, and removed by Delete. Each
 * folder name comes from GetDBFolderName, so the settings path and the image path of a batch both
 * depend on its current Database. Because of that, a loaded batch has its Database set to the
 * database whose folder it was read from.
 */
using System;
using System.Collections.Generic;
using System.IO;
using VALDEZO.GALLENEX.Scanning.Common;
using VALDEZO.GALLENEX.Scanning.Settings;

namespace VALDEZO.GALLENEX.Scanning.Objects
{
	public static class ScanBatches
	{
		#region Creating and Saving

		/// <summary>
		/// Builds the batch in memory only: nothing is written until Save is called. The "N" format
		/// gives the ID as 32 hex digits with no hyphens, so it can be used directly as a file and
		/// folder name.
		/// </summary>
		public static ScanBatch Create( GALLENEXDatabase database, ScanBatchType batchType )
		{
			var batch = new ScanBatch();
			batch.ID.Value = Guid.NewGuid().ToString("N");
			batch.Agent = AppConfig.GetAgentInfo();
			batch.Status = ScanBatch.Statuses.OpenNotScanning;
			batch.TimeStarted.Value = DateTime.Now;
			batch.BatchType = batchType;
			batch.Database = database;
			batch.WindowsUser.Value = Environment.UserName;
			return batch;
		}

		public static void Save( ScanBatch batch ) 
		{ Save( batch, 1 ); }

		/// <summary>
		/// Makes at most four attempts: tries 1 to 3 each wait 500 ms and recurse, and the failure
		/// of try 4 (4 &gt; 3) rethrows the last exception to the caller.
		/// </summary>
		private static void Save(ScanBatch batch, int tryCount)
		{
			try
			{
				Core.WriteSettingFile( "Batches\\" + GetDBFolderName( batch.Database ), batch.ID.Value, batch );
			}
			catch
			{
				if( tryCount > 3 ) throw;
				System.Threading.Thread.Sleep( 500 );
				Save( batch, tryCount + 1 );
			}
		}

		/// <summary>
		/// The new settings file is written before the old one is deleted. If any step fails, the
		/// old file is still on disk. Images are copied, not moved, so the old image folder stays
		/// in place.
		/// </summary>
		public static void ChangeDatabase(ScanBatch batch, GALLENEXDatabase newDatabase)
		{
			GALLENEXDatabase oldDB = batch.Database;
			if( oldDB == newDatabase )
				throw new InvalidOperationException( "The new batch database is the same as the current one." );

			string imagesdir = null;
			string newImagesDir = null;
			string oldFile = null;

			try
			{
				// save the settings file using the new database
				batch.Database = newDatabase;
				Save( batch );

				// get the image directory for the new location
				imagesdir = GetBatchImageDirectory(AppConfig.Get(), batch.ID.Value, oldDB);
				newImagesDir = GetBatchImageDirectory(AppConfig.Get(), batch.ID.Value, newDatabase);

				// create the new image cache location
				Directory.CreateDirectory(newImagesDir);

				// if the cache folder existed
				if (Directory.Exists(imagesdir))
				{
					// copy all the image files
					foreach( string file in Directory.GetFiles(imagesdir) )
					{
						// Overwrite is on, so files left in the new folder by an earlier failed
						// attempt are replaced rather than causing an exception.
						File.Copy( file, Path.Combine( newImagesDir, Path.GetFileName( file ) ), true );
					}
				}

				// delete the old settings file
				oldFile = Core.GetSettingFilePath( "Batches\\" + GetDBFolderName( oldDB ), batch.ID.Value );
				if( File.Exists( oldFile ) )
					File.Delete( oldFile );
			}
			catch
			{
				// if something fails we want to undo any work done -- just delete stuff
				string newFile = Core.GetSettingFilePath( "Batches\\" + GetDBFolderName( newDatabase ), batch.ID.Value );
				if( File.Exists( newFile ) )
				{ try { File.Delete( newFile); } catch{} }

				throw;
			}
		}

		private static string GetDBFolderName( GALLENEXDatabase database )
		{ return Core.GetSafeFileName( database.Name ); }

		/// <summary>
		/// Removes only the settings file; the batch's image folder is left in place, and a missing
		/// file is a no-op.
		/// </summary>
		public static void Delete( ScanBatch batch )
		{
			string path = Core.GetSettingFilePath( "Batches\\" + GetDBFolderName( batch.Database ), batch.ID.Value );
			if( File.Exists( path ) )
			{
				File.Delete( path );
			}
		}

		#endregion

		/// <summary>
		/// Compared case-insensitively with the leading dot that Path.GetExtension returns, e.g.
		/// "SCAN.JPG" matches ".jpg".
		/// </summary>
		public static readonly string[] ValidImageExtensions = new[] { ".jpg", ".jpeg", ".bmp", ".tif", ".tiff", ".gif", ".eps", ".pct", ".png", ".img", ".emf", ".exif", ".ico", ".wmf" };
		/// <summary>
		/// Returns true only when the extension is in the list and System.Drawing can open the
		/// file; any exception, such as a corrupt or locked file, gives false.
		/// </summary>
		public static bool IsImageFile( string imageFilePath )
		{
			try
			{
				string extension = Path.GetExtension( imageFilePath );
				bool isKnownExtension = false;
				foreach( var ext in ValidImageExtensions )
				{
					if( StringComparer.OrdinalIgnoreCase.Equals( ext, extension ) )
					{
						isKnownExtension = true;
						break;
					}
				}

				if( isKnownExtension )
				{
					// now attempt to create an image
					using( var img = System.Drawing.Image.FromFile( imageFilePath ) )
					{
					}
					return true;
				}
			}
			catch {}

			return false;
		}

		public static string CreateImageFilePath(AppConfig config, ScanBatch batch, string fileName)
		{ return CreateImageFilePath( config, batch, fileName, false, 1 ); }

		/// <summary>
		/// Without a numbered name the plain file name is used if it is free. Otherwise numbers are
		/// tried upward from startingNumber, e.g. "page.png" with 1 gives "page001.png", then
		/// "page002.png" if that exists. The image folder is created first so later writes to the
		/// returned path don't fail on a missing directory.
		/// </summary>
		public static string CreateImageFilePath(AppConfig config, ScanBatch batch, string fileName, bool alwaysAppendNumber, int startingNumber)
		{
			string path = Path.Combine( GetBatchImageDirectory( config, batch ), fileName );
			Directory.CreateDirectory(Path.GetDirectoryName(path));

			// a number is appended when asked for or when the file already exists
			if( alwaysAppendNumber || File.Exists( path ) )
			{
				int i = startingNumber;
				do
				{
					// "{1:000}" pads to at least three digits, so 7 gives "007" while 1000 gives
					// "1000".
					path = Path.Combine( GetBatchImageDirectory( config, batch ), string.Format( "{0}{1:000}{2}", Path.GetFileNameWithoutExtension( fileName ), i, Path.GetExtension( fileName ) ) );
					i++;
				} while( File.Exists( path ) );
			}

			return path;
		}

		/// <summary>
		/// Gives ImageCachePath\&lt;db folder&gt;\ImageCache; each batch's images go in a subfolder
		/// named by its ID below this.
		/// </summary>
		public static string GetImageCacheDirectory(AppConfig config, GALLENEXDatabase database)
		{ return System.IO.Path.Combine(System.IO.Path.Combine(config.ImageCachePath, GetDBFolderName(database)), "ImageCache"); }

		public static string GetBatchImageDirectory(AppConfig config, ScanBatch batch)
		{ return GetBatchImageDirectory( config, batch.ID.Value, batch.Database ); }

		private static string GetBatchImageDirectory(AppConfig config, string batchId, GALLENEXDatabase database)
		{
			string imagesBase = GetImageCacheDirectory(config, database);
			return System.IO.Path.Combine(imagesBase, batchId);
		}

		/// <summary>
		/// Returns null, not an empty array, when the batch has no image folder yet. On Windows, a
		/// pattern with a three-letter extension such as "*.tif" also matches ".tiff" files. The
		/// exact-extension check keeps each file only under its own extension, so it is not added
		/// twice.
		/// </summary>
		public static FileInfo[] GetBatchImageFilePaths(AppConfig config, ScanBatch batch)
		{
			string directory = GetBatchImageDirectory( config, batch );
			if( System.IO.Directory.Exists( directory ) )
			{
				var dirInfo = new System.IO.DirectoryInfo( directory );
				var files = new List<FileInfo>();
				foreach(string ext in ValidImageExtensions)
					foreach( var file in dirInfo.GetFiles( "*" + ext ) )
						if( StringComparer.OrdinalIgnoreCase.Equals( file.Extension, ext ) )
							files.Add( file );
				files.Sort( CompareImageFiles );
				return files.ToArray();
			}
			return null;
		}

		/// <summary>
		/// Orders by name, and by creation time only when names compare equal.
		/// </summary>
		private static int CompareImageFiles( FileInfo x, FileInfo y )
		{
			int i = x.Name.CompareTo( y.Name );
			if( i == 0 )
			{
				return x.CreationTime.CompareTo( y.CreationTime );
			}
			return i;
		}

		public static string GetImageID( string imageFilePath )
		{
			return ScanImage.GetID( imageFilePath );
		}

		/// <summary>
		/// Returns null when the file is missing or no reader could be opened.
		/// </summary>
		public static ScanBatch LoadBatch( GALLENEXDatabase database, string id )
		{
			string path = GetBatchFilePath( database, id );
			if( File.Exists( path ) )
			{
				using( Core.SettingFileReadState state = Core.OpenSettingFileReadState( new FileInfo( path ) ) )
				{
					if( state != null && state.Reader != null )
					{
						ScanBatch batch = state.Reader.ReadSerializableObject<ScanBatch>();
						return CorrectDatabase( batch, database );
					}
				}
			}

			return null;
		}

		public static ScanBatch[] LoadBatchList( ScanBatch.Statuses status )
		{ return LoadBatchList( null, status ); }

		public static ScanBatch[] LoadBatchList( GALLENEXDatabase database, ScanBatch.Statuses status )
		{ return LoadBatchList( database, new ScanBatch.Statuses[] { status } ); }

		/// <summary>
		/// Keeps a batch if its status equals any entry in statuses, so an empty array yields no
		/// batches. The result is in ascending start-time order.
		/// </summary>
		public static ScanBatch[] LoadBatchList( GALLENEXDatabase database, ScanBatch.Statuses[] statuses )
		{
			var batches = LoadBatchList( database );
			if( batches.Length == 0 )
				return batches;
			var newlist = new List<ScanBatch>( batches.Length );
			foreach( var b in batches )
			{
				foreach( var statuses2 in statuses )
				{
					if( b.Status == statuses2 )
					{
						newlist.Add( b );
						break;
					}
				}
			}
			newlist.Sort( CompareBatchForSorting );
			return newlist.ToArray();
		}

		/// <summary>
		/// A null database means every registered database is searched. Files that fail to read are
		/// skipped, so one bad file does not stop the listing. The result is oldest batch first.
		/// </summary>
		public static ScanBatch[] LoadBatchList( GALLENEXDatabase database )
		{
			// find all of the scanbatch configuration files
			var list = new List<ScanBatch>();

			IEnumerable<GALLENEXDatabase> databases = database == null ? AppConfig.Get().GetRegisteredDatabases() : (IEnumerable<GALLENEXDatabase>)new GALLENEXDatabase[] { database };

			foreach( var db in databases )
			{
				// load all of the config files for each database
				string folder = Path.Combine( Config.BasePath, "Batches\\" + GetDBFolderName( db ) );
				if( Directory.Exists( folder ) )
				{
					foreach( string file in Directory.GetFiles( folder, "*.cfg" ) )
					{
						try
						{
							using( Core.SettingFileReadState state = Core.OpenSettingFileReadState( new FileInfo( file ) ) )
							{
								if( state != null && state.Reader != null )
								{
									var batch = state.Reader.ReadSerializableObject<ScanBatch>();

									// for some reason the database might not have saved in its
									// config file correctly, let's check to to be sure
									batch = CorrectDatabase( batch, db );

									list.Add( batch );
								}
							}
						}
						catch {}
					}
				}
			}

			list.Sort(CompareBatchForSorting);

			return list.ToArray();
		}

		private static int CompareBatchForSorting(ScanBatch batch1, ScanBatch batch2)
		{ return batch1.TimeStarted.Value.CompareTo( batch2.TimeStarted.Value ); }

		public static string GetBatchFilePath( ScanBatch batch )
		{ return GetBatchFilePath( batch.Database, batch.ID.Value ); }

		/// <summary>
		/// Same folder that LoadBatchList scans, e.g. BasePath\Batches\&lt;db
		/// folder&gt;\&lt;id&gt;.cfg.
		/// </summary>
		public static string GetBatchFilePath(GALLENEXDatabase database, string batchId)
		{
			string dir = Path.Combine( Config.BasePath, "Batches\\" + GetDBFolderName( database ) );
			return Path.Combine( dir, batchId + ".cfg" );
		}
		public static FileInfo GetBatchFileInfo(GALLENEXDatabase database, string batchId)
		{ return new FileInfo( GetBatchFilePath( database, batchId ) ); }
		public static FileInfo GetBatchFileInfo( ScanBatch batch )
		{ return new FileInfo( GetBatchFilePath( batch ) ); }

		/// <summary>
		/// A null database leaves the batch's stored database unchanged.
		/// </summary>
		private static ScanBatch CorrectDatabase( ScanBatch batch, GALLENEXDatabase database )
		{
			// set the database if necessary
			if( database != null && batch.Database != database )
			{
				batch.Database = database;
			}
			return batch;
		}
	}
}
