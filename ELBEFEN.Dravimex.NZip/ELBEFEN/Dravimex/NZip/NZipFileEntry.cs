/*
 * Represents a file stored in a container by name, folder path and last write time, and copies it
 * out to or in from the local file system. The Path setter keeps paths in a backslash form with
 * one leading backslash and no trailing one, while the single-string constructor stores the folder
 * part as given. Metadata goes through the base class's serialization hooks, and file contents go
 * through the base data stream methods. On extraction, the resolved target must stay inside the
 * chosen folder, and the stored time is reapplied unless it is DateTime.MinValue.
 */
using System;
using System.IO;

namespace ELBEFEN.Dravimex.NZip
{
    public class NZipFileEntry : NZipEntry
    {
        /// <summary>
        /// Used as the identification name only for instances whose exact type is NZipFileEntry.
        /// </summary>
        internal const string BuiltInTypeName = "builtin://file";

        string _fileName;
        /// <summary>
        /// Starts empty rather than null so that FullPathName and OnSerialize always have a string
        /// when no folder is given.
        /// </summary>
        string _path = string.Empty;
        DateTime _lastWriteTime;

        /// <summary>
        /// Leaves the file name null and the path empty for a subclass to fill in.
        /// </summary>
        protected NZipFileEntry()
        {
        }

        /// <summary>
        /// DateTime.MinValue tells WriteToFolder not to set the file time.
        /// </summary>
        public NZipFileEntry(string fullPathName)
            : this(fullPathName, DateTime.MinValue)
        {
        }

        /// <summary>
        /// Splits at the last slash of either kind without going through the setters. So
        /// 'docs/x/a.txt' gives file name 'a.txt' and path 'docs\x', with no leading backslash, and
        /// a name with no slash leaves the path empty.
        /// </summary>
        public NZipFileEntry(string fullPathName, DateTime lastWriteTime)
        {
            string fullName = fullPathName.Replace('/', '\\');
            int lastSlash = fullName.LastIndexOf('\\');
            if (lastSlash == -1)
            {
                _fileName = fullName;
            }
            else
            {
                _fileName = fullName.Substring(lastSlash + 1);
                _path = fullName.Substring(0, lastSlash);
            }
            LastWriteTime = lastWriteTime;
        }

        /// <summary>
        /// Goes through the setters, so a slash in fileName throws, and the path 'docs/x/' is
        /// stored as '\docs\x'.
        /// </summary>
        public NZipFileEntry(string fileName, string path, DateTime lastWriteTime)
        {
            this.FileName = fileName;
            this.Path = path;
            this.LastWriteTime = lastWriteTime;
        }

        /// <summary>
        /// The field order must match OnDeserialize: name, path, time, then the UTC flag.
        /// </summary>
        protected override void OnSerialize(NZipContainer container, Stream stream)
        {
            BinaryWriter bw = new BinaryWriter(stream);

            bw.Write(_fileName);
            bw.Write(_path);
            NZipContainer.WriteDateTime(bw, _lastWriteTime);
            // A boolean is written for whether the time is in UTC or not.
            bw.Write(_lastWriteTime.Kind == DateTimeKind.Utc);
        }

        protected override void OnDeserialize(Stream stream)
        {
            BinaryReader br = new BinaryReader(stream);

            _fileName = br.ReadString();
            _path = br.ReadString();
            DateTime dateTime = NZipContainer.ReadDateTime(br);
            // the time is UTC if the flag is toggled
            if (br.ReadBoolean())
            {
                // Rebuilding from the date parts keeps millisecond precision only; any finer ticks
                // in the read value are dropped.
                _lastWriteTime = new DateTime(dateTime.Year, dateTime.Month, dateTime.Day,
                    dateTime.Hour, dateTime.Minute, dateTime.Second, dateTime.Millisecond, DateTimeKind.Utc);
            }
            else
            {
                _lastWriteTime = dateTime;
            }
        }

        public string FileName
        {
            get { return _fileName; }
            set
            {
                // Null and empty both store an empty string.
                if (string.IsNullOrEmpty(value))
                {
                    _fileName = string.Empty;
                    return;
                }
                // Rejecting both slash kinds means the name can never add a folder level to
                // FullPathName.
                if (value.Contains("/") || value.Contains("\\"))
                {
                    throw new ArgumentException("The file name cannot contain slash characters.");
                }
                _fileName = value;
            }
        }

        public string Extension
        {
            get
            {
                if (string.IsNullOrEmpty(this.FileName))
                {
                    return string.Empty;
                }
                // The result includes the dot, for example '.txt' for 'a.txt', and is empty for a
                // name without a dot.
                return System.IO.Path.GetExtension(this.FileName);
            }
        }

        public string Path
        {
            get { return _path; }
            set
            {
                if (string.IsNullOrEmpty(value))
                {
                    _path = string.Empty;
                    return;
                }
                // Unifies slashes and trims them from both ends, so '/docs/x/' becomes 'docs\x'
                // and then '\docs\x'. Input made only of slashes becomes empty.
                string normalizedPath = value.Replace('/', '\\').Trim('\\');
                if (normalizedPath.Length == 0)
                {
                    _path = string.Empty;
                }
                else
                {
                    _path = "\\" + normalizedPath;
                }
            }
        }

        /// <summary>
        /// A separator is added only when a path exists, so an entry with no folder yields just its
        /// file name.
        /// </summary>
        public string FullPathName
        {
            get
            {
                if (string.IsNullOrEmpty(this.Path))
                {
                    return FileName;
                }
                return this.Path + "\\" + this.FileName;
            }
        }

        public DateTime LastWriteTime
        {
            get { return _lastWriteTime; }
            set { _lastWriteTime = value; }
        }

        /// <summary>
        /// Subclasses fall back to the assembly-qualified name, which keeps them distinct from
        /// plain file entries.
        /// </summary>
        protected internal override string IdentificationTypeName
        {
            get 
            {
                if (this.GetType() == typeof(NZipFileEntry))
                {
                    return BuiltInTypeName;
                }
                else
                {
                    return base.IdentificationTypeName;
                }
            }
        }

        /// <summary>
        /// With no folder, FullPathName is returned unchanged. Otherwise the folder is made
        /// absolute and given a trailing separator, so that the prefix test below cannot match a
        /// sibling folder such as 'out2' for 'out'.
        /// </summary>
        public virtual string GetActualFullPath(string folderName)
        {
            string actualFile;
            if (string.IsNullOrEmpty(folderName))
            {
                actualFile = this.FullPathName;
            }
            else
            {
                string basePath = System.IO.Path.GetFullPath(folderName);
                if (!basePath.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString()))
                {
                    basePath += System.IO.Path.DirectorySeparatorChar;
                }
                // The leading backslash is trimmed first; otherwise Combine would treat the entry
                // path as rooted and drop basePath.
                // Entry paths use backslashes; on Linux each becomes a folder separator.
                actualFile = System.IO.Path.GetFullPath(System.IO.Path.Combine(basePath, this.FullPathName.TrimStart('\\').Replace('\\', System.IO.Path.DirectorySeparatorChar)));
                // Catches '..' segments that GetFullPath resolves outside basePath; for example,
                // '\..\x.txt' throws. The comparison ignores case.
                if (!actualFile.StartsWith(basePath, StringComparison.OrdinalIgnoreCase))
                {
                    throw new InvalidOperationException("The entry path resolves outside of the target folder.");
                }
            }
            return actualFile;
        }

        public virtual void WriteToFolder(string folderName)
        {
            // The data stream is opened first, so an entry without an owner throws before any
            // folder or file is created.
            using (Stream readStream = this.OpenDataStream())
            {
                string actualFile = GetActualFullPath(folderName);
                string directoryName = System.IO.Path.GetDirectoryName(actualFile);
                if (!string.IsNullOrEmpty(directoryName))
                {
                    Directory.CreateDirectory(directoryName);
                }
                // FileMode.Create truncates an existing file. Other processes may read it, but not
                // write to it, during the copy.
                using (FileStream fileStream = File.Open(actualFile, FileMode.Create, FileAccess.Write, FileShare.Read))
                {
                    this.CopyStream(readStream, fileStream, 4096);
                }
                // The time is applied after the file stream is closed. A Utc kind sets
                // LastWriteTimeUtc; Local and Unspecified are applied as local time.
                if (this.LastWriteTime != DateTime.MinValue)
                {
                    FileInfo fileInfo = new FileInfo(actualFile);
                    if (this.LastWriteTime.Kind == DateTimeKind.Utc)
                    {
                        fileInfo.LastWriteTimeUtc = this.LastWriteTime;
                    }
                    else
                    {
                        fileInfo.LastWriteTime = this.LastWriteTime;
                    }
                }
            }
        }

        /// <summary>
        /// Only the contents are taken from the file; LastWriteTime and the names of the entry stay
        /// as they are.
        /// </summary>
        public virtual void WriteToContainer(NZipContainer container, string fullFilePath)
        {
            using (Stream fileStream = File.Open(fullFilePath, FileMode.Open, FileAccess.Read, FileShare.Read))
            {
                this.WriteDataStream(container, fileStream);
            }
        }
    }
}
