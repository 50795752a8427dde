/*
 * Defines the base for items stored in a container. Each entry writes and reads its own metadata
 * through the OnSerialize and OnDeserialize hooks, and the internal wrappers run those hooks
 * inside a chunked EmbeddedStream so that a reader can skip whatever a subclass leaves unread.
 * SetOwner binds an entry to one container. Data streams are built by asking the owner or target
 * container for a raw stream and then wrapping it in the storage providers: writing wraps them in
 * list order, and reading wraps them in reverse list order.
 */
using System;
using System.IO;

namespace ELBEFEN.Dravimex.NZip
{
    public abstract class NZipEntry
    {
        public enum StorageType { Uncompressed, Compressed }

        NZipContainer _owner;
        StorageProviderCollection _storageProviders;

        protected abstract void OnSerialize(NZipContainer container, Stream stream);
        protected abstract void OnDeserialize(Stream stream);

        protected internal NZipEntry()
        {
        }

        /// <summary>
        /// Builds the name from the type's full name plus only the part of the assembly name before
        /// the first comma. For example, the assembly name 'Lib, Culture=neutral' gives
        /// 'Ns.MyEntry, Lib'.
        /// </summary>
        public static string GetIdentificationTypeName(Type type)
        {
            string assemblyName = type.Assembly.FullName;
            int commaIndex = assemblyName.IndexOf(',');
            if (commaIndex != -1)
            {
                assemblyName = assemblyName.Substring(0, commaIndex).Trim();
            }
            return type.FullName + ", " + assemblyName;
        }

        #region InternalSerialize & InternalDeserialize

        /// <summary>
        /// The value -1 marks that no data position has been set.
        /// </summary>
        internal long InternalDataStartPosition = -1;

        internal void InternalSerialize(NZipContainer container, Stream stream)
        {
            BinaryWriter bw = new BinaryWriter(stream);
            // Because closeUnderlyingStream is false, disposing the wrapper writes its end marker
            // but leaves the container stream open for whatever follows.
            using (EmbeddedStream es = new EmbeddedStream(stream, EmbeddedStream.OpenModes.Write, false))
            {
                OnSerialize(container, es);
            }
        }

        internal void InternalDeserialize(Stream stream)
        {
            BinaryReader br = new BinaryReader(stream);
            using (EmbeddedStream es = new EmbeddedStream(stream, EmbeddedStream.OpenModes.Read, false))
            {
                OnDeserialize(es);
                // Read the rest of the embedded stream to set the stream to the end of the data
                es.ReadToEnd();
            }
        }
        #endregion

        public NZipContainer Owner
        {
            get { return _owner; }
        }

        /// <summary>
        /// An entry can be owned once only: a second call throws even if it passes the same
        /// container. Passing null while unowned leaves the entry unowned.
        /// </summary>
        internal void SetOwner(NZipContainer owner)
        {
            if (_owner != null)
            {
                throw new InvalidOperationException("The entry has already been assigned an owner.");
            }
            _owner = owner;
        }

        /// <summary>
        /// The collection is created lazily, so reading this property allocates an empty
        /// collection. The HasStorageProvider overloads check the field instead, to avoid that.
        /// </summary>
        public StorageProviderCollection StorageProviders
        {
            get
            {
                if (_storageProviders == null)
                {
                    _storageProviders = new StorageProviderCollection();
                }
                return _storageProviders;
            }
        }

        /// <summary>
        /// Exposes the raw field, which may be null, and lets internal code swap the whole
        /// collection.
        /// </summary>
        internal StorageProviderCollection InternalStorageProviders
        {
            get { return _storageProviders; }
            set { _storageProviders = value; }
        }

        public bool HasStorageProvider(Type storageProviderType)
        {
            if (_storageProviders == null)
            {
                return false;
            }
            else
            {
                return _storageProviders.Contains(storageProviderType);
            }
        }

        public bool HasStorageProvider(StorageProvider storageProvider)
        {
            if (_storageProviders == null)
            {
                return false;
            }
            else
            {
                return _storageProviders.Contains(storageProvider);
            }
        }

        /// <summary>
        /// Throws when no owner is set. The owner's raw stream is wrapped by the providers from the
        /// last one to the first.
        /// </summary>
        public virtual Stream OpenDataStream()
        {
            if (this.Owner == null)
            {
                throw new InvalidOperationException();
            }
            Stream stream = this.Owner.OpenDataStream(this);
            for (int x = this.StorageProviders.Count - 1; x >= 0; x--)
            {
                stream = this.StorageProviders[x].GetReadStream(stream);
            }
            return stream;
        }

        /// <summary>
        /// The caller receives the outermost wrapper; the overload below disposes it with a using
        /// block.
        /// </summary>
        public virtual Stream WriteDataStream(NZipContainer container)
        {
            if (container == null)
            {
                throw new ArgumentNullException();
            }

            Stream stream = container.WriteDataStream(this);
            foreach (StorageProvider sp in this.StorageProviders)
            {
                stream = sp.GetWriteStream(stream);
            }
            return stream;
        }

        /// <summary>
        /// Copies dataStream from its current position to its end. dataStream itself is not
        /// disposed here.
        /// </summary>
        public virtual void WriteDataStream(NZipContainer container, Stream dataStream)
        {
            using (Stream stream = this.WriteDataStream(container))
            {
                CopyStream(dataStream, stream, 4096);
            }
        }

        /// <summary>
        /// Copies until Read returns 0, so a short read in the middle does not end the copy. A
        /// bufferSize of 0 copies nothing.
        /// </summary>
        protected void CopyStream(Stream readStream, Stream writeStream, int bufferSize)
        {
            byte[] buffer = new byte[bufferSize];
            int bytesRead = readStream.Read(buffer, 0, bufferSize);
            while (bytesRead > 0)
            {
                writeStream.Write(buffer, 0, bytesRead);
                bytesRead = readStream.Read(buffer, 0, buffer.Length);
            }
        }

        /// <summary>
        /// Subclasses can override this to return a shorter built-in name instead of the
        /// assembly-qualified one.
        /// </summary>
        protected internal virtual string IdentificationTypeName
        {
            get { return GetIdentificationTypeName(GetType()); }
        }
    }
}
