/*
 * Holds the pluggable storage providers that wrap an entry's data stream, a deflate-based
 * provider, and the collection that holds an entry's providers. Each provider returns a wrapper
 * stream over a base stream for reading or writing. Subclasses can persist their own settings
 * through protected serialize hooks, which the assembly calls via internal wrappers. Lookups in
 * the collection match the exact runtime type.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;

namespace ELBEFEN.Dravimex.NZip
{
    public abstract class StorageProvider
    {
        public abstract Stream GetReadStream(Stream baseStream);
        public abstract Stream GetWriteStream(Stream baseStream);

        /// <summary>
        /// By default the name comes from NZipEntry based on the runtime type; subclasses can
        /// override it with a fixed string, as the deflate provider does.
        /// </summary>
        protected internal virtual String IdentificationTypeName
        {
            get { return NZipEntry.GetIdentificationTypeName(GetType()); }
        }
        /// <summary>
        /// Internal wrappers let assembly code reach the protected hooks, whose base versions read
        /// and write nothing.
        /// </summary>
        internal void InternalSerialize(Stream stream)
        {
            OnSerialize(stream);
        }

        internal void InternalDeserialize(Stream stream)
        {
            OnDeserialize(stream);
        }

        protected virtual void OnSerialize(Stream stream) { }

        protected virtual void OnDeserialize(Stream stream) { }
    }

    public class CompressionStorageProvider : StorageProvider 
    {
        internal const String BuiltInTypeName = "builtin://compression/deflate";

        public static void Configure(NZipEntry entry) 
        {
            entry.StorageProviders.Add(new CompressionStorageProvider());
        }

        public static Boolean IsConfigured(NZipEntry entry) 
        {
            return entry.HasStorageProvider(typeof(CompressionStorageProvider));
        }

        protected internal override String IdentificationTypeName
        {
            get { return BuiltInTypeName; }
        }

        public override Stream GetReadStream(Stream baseStream) 
        {
            // leaveOpen is false, so disposing the returned stream also disposes baseStream.
            return new System.IO.Compression.DeflateStream(baseStream, System.IO.Compression.CompressionMode.Decompress, false);
        }

        public override Stream GetWriteStream(Stream baseStream) 
        {
            // The compressed output is only complete in baseStream once the returned stream is
            // disposed or closed.
            return new System.IO.Compression.DeflateStream(baseStream, System.IO.Compression.CompressionMode.Compress, false);
        }
    }
    
    /// <summary>
    /// Items is the mutable list behind the read-only base, so only these methods can change the
    /// contents.
    /// </summary>
    public class StorageProviderCollection : ReadOnlyCollection<StorageProvider> 
    {
        internal StorageProviderCollection() : base(new List<StorageProvider>()){}
        internal StorageProviderCollection(Int32 count) : base(new List<StorageProvider>(count)) {}

        public void Add(StorageProvider storageProvider) 
        {
            Items.Add(storageProvider);
        }

        public Boolean Remove(StorageProvider storageProvider)
        {
            return Items.Remove(storageProvider);
        }

        public void RemoteAt(Int32 index) 
        {
            Items.RemoveAt(index);
        }

        public Boolean Contains(Type storageProviderType) 
        { 
            // Exact type equality: a subclass of storageProviderType does not match.
            foreach (StorageProvider s in Items) 
            {
                if (s.GetType() == storageProviderType) { return true; }
            }

            return false;
        }

        public StorageProvider this[Type storageProviderType] 
        {
            get
            {
                // Returns the first provider whose exact type matches, or null if none does.
                foreach (StorageProvider s in Items) 
                {
                    if (s.GetType() == storageProviderType) { return s; }
                }

                return null;
            }
        }
    }
}
