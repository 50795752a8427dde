/*
 * Process-wide static helpers. The static constructor computes the OS version flag once and hooks
 * AppDomain unload, at which point a registry of weakly held disposables is disposed. The
 * remaining helpers are stateless: they queue work to the thread pool with optional retries or
 * onto a dedicated thread, resolve host names to endpoints, format bytes as hex and compare byte
 * arrays.
 */
using System;
using System.Collections.Generic;
using System.Net;
using System.Threading;
using System.Text;
using System.Management;
using System.Security.Cryptography;
using System.IO;

namespace ELBEFEN.Dravimex.Coms
{
    internal static class Utils
    {
        /// <summary>
        /// Weak references mean registering does not keep an object alive. Entries for collected
        /// objects stay until unload or unregistration, and every access locks this list itself.
        /// </summary>
        static List<WeakReference> _objectsToDispose = new List<WeakReference>();

        private static readonly char[] HexChars = {
                            '0', '1', '2', '3', '4', '5', '6', '7', '8', '9', 'A', 'B', 'C', 'D', 'E', 'F'
                       };

        /// <summary>
        /// Runs once before first use: it caches the OS check and subscribes to domain unload so
        /// that registered objects get disposed.
        /// </summary>
        static Utils()
        {
            IsGreaterThanWindows2K = GetIsGreaterThanWindows2K();
            AppDomain.CurrentDomain.DomainUnload += new EventHandler(CurrentDomain_DomainUnload);
        }

        static void CurrentDomain_DomainUnload(object sender, EventArgs e)
        {
            IDisposable d;
            lock(_objectsToDispose)
            {
                // Iterates a snapshot copy. A Dispose that registers or unregisters on this thread
                // can re-enter the lock and change the list, which enumerating the live list would
                // reject.
                foreach(WeakReference r in _objectsToDispose.ToArray())
                {
                    try
                    {
                        // Entries whose target was collected give null and are skipped. An
                        // exception from one Dispose is swallowed so the rest still run.
                        d = (r.Target as IDisposable);
                        if (d != null) d.Dispose();
                    }
                    catch 
                    { 
                        //Nothing to do
                    }
                }
                // Every entry is dropped afterwards, so a second unload event finds nothing to
                // dispose.
                _objectsToDispose.Clear();
            }
        }

        public static void RegisterAutoDisposeObject(IDisposable @object)
        {
            lock(_objectsToDispose)
                _objectsToDispose.Add(new WeakReference(@object));
        }

        public static void UnregisterAutoDisposeObject(IDisposable @object)
        {
            lock (_objectsToDispose)
                for (int i = _objectsToDispose.Count - 1;i >= 0;--i)
                    if (_objectsToDispose[i].Target == @object)
                    {
                        _objectsToDispose.RemoveAt(i);
                        break;
                    }
        }

        public static void ValidateCompressionLevel(int level)
        {
            // Accepts 1 through 9 inclusive; both 0 and 10 throw.
            if (level < 1 || level > 9) 
                throw new ArgumentOutOfRangeException("CompressionLevel");
        }

        internal static void StartThread(WaitCallback callback, object state)
        {
            // No retries: the first time the pool refuses the item, this throws.
            StartThread(callback, state, 0, 0);
        }

        internal static void StartThread(WaitCallback callback, object state, int retriesIfFull, int retrySleepTimeout)
        {
            int retryCount = 0;
            while (true)
            {
                // UnsafeQueueUserWorkItem does not carry the caller's execution context over to
                // the callback.
                if (ThreadPool.UnsafeQueueUserWorkItem(callback, state)) return;

                // With retriesIfFull = 2, queuing is tried three times, with a sleep of
                // retrySleepTimeout ms after each of the first two failures, before throwing.
                if (++retryCount > retriesIfFull) throw new ThreadStateException("Thread pool is full.");

                Thread.Sleep(retrySleepTimeout);
            }
        }

        /// <summary>
        /// With NoWorkerPool the callback runs on a new background thread of the given priority
        /// instead of the thread pool.
        /// </summary>
        internal static void StartThread(WaitCallback callback, object state, ThreadPriority priority, RadixWaitCallbackFlags flags)
        {
            // Without NoWorkerPool, priority is ignored and the work goes to the pool with no
            // retries.
            if ((flags & RadixWaitCallbackFlags.NoWorkerPool) == 0)
            {
                StartThread(callback, state);
                return;
            }
            Thread thread = new Thread(delegate() { callback(state); });
            // A background thread does not keep the process running after the foreground threads
            // end.
            thread.IsBackground = true;
            thread.Priority = priority;
            thread.Start();
        }

        internal static IPEndPoint[] GetIPEndPoints(string bindingHost, int port)
        {
            return GetIPEndPoints(new string[] { bindingHost }, port);
        }

        internal static IPEndPoint[] GetIPEndPoints(string[] bindingHosts, int port)
        {
            List<IPEndPoint> ret = new List<IPEndPoint>();
            foreach (string bindingHost in bindingHosts)
            {
                // Dns.GetHostAddresses may return several addresses for one name, and each becomes
                // an endpoint on the same port. A name that fails to resolve throws, and no
                // partial list is returned.
                IPAddress[] addresses = Dns.GetHostAddresses(bindingHost);
                foreach (IPAddress ip in addresses)
                    ret.Add(new IPEndPoint(ip, port));
            }
            return ret.ToArray();
        }

        internal static IPEndPoint[] GetIPEndPoints(IPAddress[] addresses, int port)
        {
            // Sized up front because there is exactly one endpoint per address.
            List<IPEndPoint> ret = new List<IPEndPoint>(addresses.Length);
            foreach (IPAddress ip in addresses)
                ret.Add(new IPEndPoint(ip, port));
            return ret.ToArray();
        }

        internal static string byteArrayToHexString(byte[] data)
        {
            byte b = 0;

            // Null or empty input returns null, not an empty string.
            if (data == null || data.Length <= 0)
                return null;

            StringBuilder result = new StringBuilder(data.Length * 2);

            for (int i = 0; i < data.Length; i++)
            {
                // Writes the high nibble first, then the low one: 0x3C gives 3 from 0x30 shifted
                // right by four, then C.
                b = (byte)(data[i] & 0xF0);
                b >>= 4;
                b &= 0x0F;
                result.Append(HexChars[b]);

                b = (byte)(data[i] & 0x0F);
                result.Append(HexChars[b]);
            }

            return result.ToString();
        }

        public static bool ArraysEqual(byte[] array1, byte[] array2)
        {
            // Null and zero-length arrays count as equal to each other; an empty array and a
            // non-empty one are unequal.
            if (IsByteArrayEmpty(array1) && IsByteArrayEmpty(array2)) return true;
            if (IsByteArrayEmpty(array1) || IsByteArrayEmpty(array2)) return false;
            // Same length is required, then every byte must match in order.
            if(array1.Length == array2.Length)
            {
                for(int i = 0; i < array1.Length; i++)
                {
                    if (array1[i] != array2[i])
                        return false;
                }
            }
            else
                return false;
            return true;
        }

        private static bool IsByteArrayEmpty(byte[] array)
        {
            return array == null || array.Length == 0;
        }

        /// <summary>
        /// Set by the static constructor and fixed afterwards.
        /// </summary>
        internal static readonly bool IsGreaterThanWindows2K;

        private static bool GetIsGreaterThanWindows2K()
        {
            OperatingSystem OS = Environment.OSVersion;

            // True when the major version is above 5 on any platform other than Win32Windows, or
            // for any version 5.x with a minor above 0. For example, 5.1 gives true and 5.0 gives
            // false.
            return (
                        (OS.Platform != PlatformID.Win32Windows && OS.Version.Major > 5) ||
                        (OS.Version.Major == 5 && OS.Version.Minor > 0)
                        );
        }


    }

    namespace Serialization { public delegate void WriteHandler(BinarySerialization.BinaryWriter writer, object state); }
    namespace Serialization { public delegate void WriteHandler2(BinarySerialization.BinaryWriter writer, CallbackSerializer2 serializer); }
}
