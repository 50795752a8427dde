/*
 * Stores a TWAIN scanner's parameters in a per-product setting file in the Scanners subdirectory,
 * named "SCN-" plus the device's product name. Get loads it and falls back to fresh defaults on a
 * missing file or any failure, and Save writes it through Core. Serialization always writes format
 * version 2 as a raw parameter blob, while reading also accepts the version 1 layout of
 * resolution, XML parameters and JPEG compression.
 */
using System.IO;
using Atalasoft.Twain;
using ELBEFEN.Dravimex.Coms.Serialization;

namespace VALDEZO.GALLENEX.Scanning.Settings
{
    public class ScannerSettings : ISerializableEx
    {
        private Device _device;

        private static string GetObjectName(Device device)
        {
            return "SCN-" + device.Identity.ProductName;
        }

        /// <summary>
        /// Any exception while opening or deserializing is swallowed, and a new instance bound to
        /// the same device is returned instead.
        /// </summary>
        public static ScannerSettings Get(Device device)
        {
            try
            {
                using (Core.SettingFileReadState state = Core.OpenSettingFileReadState("Scanners", GetObjectName(device)))
                {
                    if (state.Reader != null)
                    {
                        // The device is passed as serialization state so Deserialize can bind it
                        // when _device is still null.
                        return state.Reader.ReadSerializableObject<ScannerSettings>(device);
                    }
                }
            }
            catch
            {
            }
            return new ScannerSettings(device);
        }

        public static void Save(ScannerSettings settings)
        {
            Core.WriteSettingFile("Scanners", GetObjectName(settings.Device), settings);
        }

        private ScannerSettings(Device device)
        {
            _device = device;
            // Default JPEG compression; version 2 data does not carry this value, so it stays 50
            // after such a load.
            _jpegCompression = 50;
        }

        #region ISerializableEx Members

        void ISerializableEx.Serialize(SerializationWriter writer, object state)
        {
            // Device parameters are read or written only while a ScannerOpenState for the device
            // exists, and it is disposed afterwards.
            using (ScannerOpenState s = new ScannerOpenState(_device))
            {
                // Format version marker read back by Deserialize; the byte array that follows must
                // keep this order.
                writer.WritePositiveInteger(2);
                //Make a memory stream from _device.SaveParameters
                MemoryStream ms = new MemoryStream();
                _device.SaveParameters(ms);
                writer.WriteByteArray(ms.ToArray());
            }
        }

        void ISerializableEx.Deserialize(SerializationReader reader, object state)
        {
            // Keeps an already bound device and only adopts the state object when it is a Device.
            if (_device == null && state is Device)
            {
                _device = (Device)state;
            }

            using (ScannerOpenState s = new ScannerOpenState(_device))
            {
                int version = reader.ReadPositiveInteger();
                // Version 1 field order: resolution as double, an XML parameter stream, then the
                // JPEG compression integer.
                if (version == 1)
                {
                    float resolution = (float)reader.ReadDouble();
                    using (Stream stream = reader.OpenReadStream())
                    {
                        _device.LoadXmlParameters(stream);
                    }
                    _device.Resolution = new TwainResolution(resolution, resolution);
                    // Goes through the property, so an out-of-range stored value is clamped.
                    JpegCompression = reader.ReadInteger();
                }else
                {
                    // Any version other than 1 is read as the version 2 parameter blob.
                    byte[] stateBlob = reader.ReadByteArray();
                    MemoryStream ms = new MemoryStream(stateBlob);
                    ms.Position = 0;
                    _device.LoadParameters(ms);
                }
            }
        }

        #endregion

        public Device Device
        {
            get { return _device; }
        }

        private int _jpegCompression;

        public int JpegCompression
        {
            get { return _jpegCompression; }
            set
            {
                // Clamps to 0..100: -5 stores 0, 150 stores 100, 75 stays 75.
                if (value < 0)
                {
                    _jpegCompression = 0;
                }
                else if (value > 100)
                {
                    _jpegCompression = 100;
                }
                else
                {
                    _jpegCompression = value;
                }
            }
        }


    }
}
