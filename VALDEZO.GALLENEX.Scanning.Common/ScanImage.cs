using System;
using System.IO;
using ELBEFEN.Dravimex.Coms.ObjectModel;
using ELBEFEN.Dravimex.Coms.Serialization;

namespace VALDEZO.GALLENEX.Scanning.Common
{
    /// <summary>
    /// One page image sent to the server. It is made from the image file's path and carries the
    /// file's bytes, read when it is serialized. Its ID is the file name.
    /// </summary>
    public class ScanImage : VersionSerializableObject
    {
        private string _id;
        private DateTime _creationTime;
        private string _fullPath;
        private byte[] _data;

        public ScanImage(string fullPath, DateTime creationTime)
        {
            _fullPath = fullPath;
            _id = GetID(fullPath);
            _creationTime = creationTime;
        }

        public static string GetID(string fileName)
        {
            return Path.GetFileName(fileName);
        }

        public string ID
        {
            get { return _id; }
        }

        public DateTime CreationTime
        {
            get { return _creationTime; }
        }

        /// <summary>
        /// The image file's bytes: read from the file on the sending side.
        /// </summary>
        public byte[] Data
        {
            get
            {
                if (_data == null && _fullPath != null)
                    return File.ReadAllBytes(_fullPath);
                return _data;
            }
        }

        protected override void OnSerialize(SerializationWriter writer, object state)
        {
            base.OnSerialize(writer, state);
            writer.WriteString(_id);
            writer.WriteDateTime(_creationTime);
            writer.WriteByteArray(Data);
        }

        protected override void OnDeserialize(SerializationReader reader, object state)
        {
            base.OnDeserialize(reader, state);
            _id = reader.ReadString();
            _creationTime = reader.ReadDateTime();
            _data = reader.ReadByteArray();
        }
    }
}
