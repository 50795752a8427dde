// Stand-in for the TWAIN scanning library the program is written against, which no registry serves.
// It offers one scanner, "Folder Scanner", whose pages are the image files (TIFF, JPEG, PNG, BMP) of a
// folder: the environment variable STANDIN_SCANNER_FOLDER, else the appSettings key
// "StandInScanner.Folder" of the program's .config (relative paths resolve against the program's folder).
// Only the members the program calls are here.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Configuration;
using System.IO;

namespace Atalasoft.Twain
{
    public class Acquisition
    {
        public const string FolderVariable = "STANDIN_SCANNER_FOLDER";
        public const string FolderSetting = "StandInScanner.Folder";

        private readonly DeviceCollection _devices;

        public Acquisition()
        {
            _devices = new DeviceCollection(new Device("Folder Scanner"));
        }

        public bool SystemHasTwain
        {
            get { return true; }
        }

        public DeviceCollection Devices
        {
            get { return _devices; }
        }

        /// <summary>The page folder as set, resolved to a full path; null when none is set.</summary>
        internal static string GetPageFolder()
        {
            string folder = Environment.GetEnvironmentVariable(FolderVariable);
            if (string.IsNullOrEmpty(folder))
                folder = ConfigurationManager.AppSettings[FolderSetting];
            if (string.IsNullOrEmpty(folder))
                return null;
            return Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, folder));
        }
    }

    public class DeviceCollection : IEnumerable<Device>
    {
        private readonly List<Device> _devices;

        internal DeviceCollection(params Device[] devices)
        {
            _devices = new List<Device>(devices);
        }

        public int Count
        {
            get { return _devices.Count; }
        }

        public Device this[int index]
        {
            get { return _devices[index]; }
        }

        public Device Default
        {
            get { return _devices.Count > 0 ? _devices[0] : null; }
        }

        public IEnumerator<Device> GetEnumerator()
        {
            return _devices.GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }
    }

    public class TwainIdentity
    {
        private readonly string _productName;

        internal TwainIdentity(string productName)
        {
            _productName = productName;
        }

        public string ProductName
        {
            get { return _productName; }
        }
    }

    public class TwainResolution
    {
        public TwainResolution(float x, float y)
        {
            X = x;
            Y = y;
        }

        public float X { get; private set; }
        public float Y { get; private set; }
    }

    public class DocumentFeeder
    {
        public bool Enabled { get; set; }
        public bool AutoFeed { get; set; }
    }
}
