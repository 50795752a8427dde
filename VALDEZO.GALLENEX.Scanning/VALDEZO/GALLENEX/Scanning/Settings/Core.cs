/*
 * Maps a setting name, optionally under a subdirectory, to a .cfg file below Config.BasePath and
 * reads or writes it with the Dravimex binary serializer. Readers and writers come inside state
 * objects that own the file stream, so callers must dispose the state when finished. Reading a
 * missing file yields an empty state instead of an exception. Whole-object writes are serialized
 * to a temporary file first, which is then copied over the target. The nested state classes share
 * one disposal path that closes the stream.
 */
using System;
using System.IO;
using System.Text;
using ELBEFEN.Dravimex.Config;
using ELBEFEN.Dravimex.Coms.Serialization;
using ELBEFEN.Dravimex.Coms.Serialization.BinarySerialization;
using BinaryReader = ELBEFEN.Dravimex.Coms.Serialization.BinarySerialization.BinaryReader;
using BinaryWriter = ELBEFEN.Dravimex.Coms.Serialization.BinarySerialization.BinaryWriter;

namespace VALDEZO.GALLENEX.Scanning.Settings
{
    /// <summary>
    /// Core class used to read and write setting files with the ELBEFEN.Dravimex.Coms serialization
    /// </summary>
    public static class Core
    {
        public const string SettingFileExtension = ".cfg";

        /// <summary>
        /// Drops every character the platform reports as invalid in a file name and keeps the rest
        /// in order, so "A/B" becomes "AB"; an input made only of invalid characters returns an
        /// empty string.
        /// </summary>
        internal static string GetSafeFileName(string value)
        {
            // The input length is an upper bound on the result, since characters are only removed.
            StringBuilder safeFileName = new StringBuilder(value.Length);
            bool ok;
            foreach (char c in value.ToCharArray())
            {
                ok = true;
                // Linear scan of the invalid set; the first match rejects the character.
                foreach (char i in Path.GetInvalidFileNameChars())
                {
                    if (c == i)
                    {
                        ok = false;
                        break;
                    }
                }
                if (ok)
                {
                    safeFileName.Append(c);
                }
            }
            return safeFileName.ToString();
        }

        /// <summary>
        /// With subDir "Scanners" and objectName "SCN-A/B" the result is
        /// BasePath/Scanners/SCN-AB.cfg; a null or empty subDir puts the file directly in BasePath.
        /// </summary>
        public static string GetSettingFilePath(string subDir, string objectName)
        {
            if (string.IsNullOrEmpty(subDir))
            {
                return Path.Combine(Config.BasePath, GetSafeFileName(objectName) + SettingFileExtension);
            }
            return Path.Combine(Path.Combine(Config.BasePath, subDir), GetSafeFileName(objectName) + SettingFileExtension);
        }

        public static T OpenSettingFile<T>(string objectName) where T : ISerializableEx, new()
        {
            return OpenSettingFile<T>(null, objectName);
        }

        /// <summary>
        /// Returns default(T), which is null for reference types, when the file does not exist,
        /// because the read state then has no reader.
        /// </summary>
        public static T OpenSettingFile<T>(string subDir, string objectName) where T : ISerializableEx
        {
            using (SettingFileReadState state = OpenSettingFileReadState(subDir, objectName))
            {
                if (state != null && state.Reader != null)
                {
                    return state.Reader.ReadSerializableObject<T>();
                }
            }
            return default(T);
        }

        public static void WriteSettingFile(string objectName, ISerializableEx settings)
        {
            WriteSettingFile(null, objectName, settings);
        }

        /// <summary>
        /// The target file is only replaced after serialization into the temporary file has
        /// completed, so an exception while serializing leaves the existing setting file untouched.
        /// </summary>
        public static void WriteSettingFile(string subDir, string objectName, ISerializableEx settings)
        {
            string tempfilePath = Path.GetTempFileName();
            using (SettingFileWriteState state = OpenSettingFileWriteState(new FileInfo(tempfilePath)))
            {
                state.Writer.WriteSerializableObject(settings);
            }

            string filePath = GetSettingFilePath(subDir, objectName);
            // The subdirectory may not exist yet; CreateDirectory does nothing if it already
            // exists.
            Directory.CreateDirectory(Path.GetDirectoryName(filePath));
            // Overwrite is true, so an existing setting file is replaced.
            File.Copy(tempfilePath, filePath, true);
            // Deletion failures are ignored; the copy has already succeeded at this point.
            TryDelete(tempfilePath);
        }

        public static SettingFileReadState OpenSettingFileReadState(string objectName)
        {
            return OpenSettingFileReadState(null, objectName);
        }

        public static SettingFileReadState OpenSettingFileReadState(string subDir, string objectName)
        {
            return OpenSettingFileReadState(new FileInfo(GetSettingFilePath(subDir, objectName)));
        }

        /// <summary>
        /// The stream is opened with FileShare.None, so the file stays exclusively locked until the
        /// returned state is disposed.
        /// </summary>
        public static SettingFileReadState OpenSettingFileReadState(FileInfo settingFileInfo)
        {
            FileStream fileStream = null;
            try
            {
                // A missing file is not an error: control falls through to the empty state
                // returned at the end.
                if (settingFileInfo.Exists)
                {
                    fileStream = File.Open(settingFileInfo.FullName, FileMode.Open, FileAccess.Read, FileShare.None);
                    BinaryReader reader = new BinaryReader(fileStream);
                    return new SettingFileReadState(fileStream, reader);
                }
            }
            catch
            {
                // If the reader constructor throws after the stream opened, the stream is closed
                // here before the exception is rethrown, since no state object exists yet to own
                // it.
                if (fileStream != null)
                {
                    fileStream.Close();
                }
                throw;
            }
            // Both members null signals "no file"; disposing this state does nothing.
            return new SettingFileReadState(null, null);
        }

        public static SettingFileWriteState OpenSettingFileWriteState(string objectName)
        {
            return OpenSettingFileWriteState(null, objectName);
        }

        public static SettingFileWriteState OpenSettingFileWriteState(string subDir, string objectName)
        {
            string filePath = GetSettingFilePath(subDir, objectName);
            // Only this overload creates the directory; the FileInfo overload expects it to exist.
            Directory.CreateDirectory(Path.GetDirectoryName(filePath));
            return OpenSettingFileWriteState(new FileInfo(filePath));
        }

        public static SettingFileWriteState OpenSettingFileWriteState(FileInfo fileInfo)
        {
            // FileMode.Create truncates an existing file, so its previous contents are lost as
            // soon as this opens.
            FileStream fileStream = File.Open(fileInfo.FullName, FileMode.Create, FileAccess.ReadWrite, FileShare.None);
            BinaryWriter writer = new BinaryWriter(fileStream);
            return new SettingFileWriteState(fileStream, writer);
        }

        /// <summary>
        /// Swallows every exception from the delete.
        /// </summary>
        private static void TryDelete(string filePath)
        {
            try
            {
                File.Delete(filePath);
            }
            catch
            {
            }
        }

        /// <summary>
        /// Owns the FileStream; Reader or Writer in the subclasses wrap the same stream and are not
        /// disposed separately.
        /// </summary>
        public class SettingFileState : IDisposable
        {
            public FileStream FileStream;

            protected SettingFileState(FileStream fileStream)
            {
                FileStream = fileStream;
            }

            public void Dispose()
            {
                Dispose(true);
                GC.SuppressFinalize(this);
            }

            protected virtual void Dispose(bool disposing)
            {
                // Setting FileStream to null afterwards makes repeated Dispose calls harmless.
                if (disposing && FileStream != null)
                {
                    FileStream.Close();
                    FileStream = null;
                }
            }
        }

        public class SettingFileWriteState : SettingFileState
        {
            public BinaryWriter Writer;

            public SettingFileWriteState(FileStream fileStream, BinaryWriter writer)
                : base(fileStream)
            {
                Writer = writer;
            }
        }

        public class SettingFileReadState : SettingFileState
        {
            public BinaryReader Reader;

            public SettingFileReadState(FileStream fileStream, BinaryReader reader)
                : base(fileStream)
            {
                Reader = reader;
            }
        }
    }
}
