/*
 * Stores a sequence of typed entries in one stream and reads them back. Each entry is written as
 * an embedded header stream followed by an embedded data stream, and an empty header ends the
 * sequence. Entry and storage provider type names are written in full only on first use; after
 * that only a small integer index is written, and the reader maps it back through
 * StreamIndexedList. In write mode WriteDataStream writes a header and hands out the data stream,
 * and Dispose writes the end marker; in read mode the headers are scanned lazily on first access,
 * and OpenDataStream seeks back to an entry's data.
 */
using System;
using System.IO;
using System.Reflection;
using System.Collections.Generic;
using System.Collections.ObjectModel;

namespace ELBEFEN.Dravimex.NZip
{
	/// <summary>
	/// The open mode is fixed for the container's lifetime, and every data-stream call checks it.
	/// Only one entry data stream is active at a time.
	/// </summary>
	public class NZipContainer
		: IDisposable
	{
		public enum OpenModes
		{
			Read,
			Write,
		}

		/// <summary>
		/// Describes an entry type and caches the parameterless constructor used to create
		/// instances while reading; the constructor is looked up either at once or on first use of
		/// ConstructorInfo.
		/// </summary>
		protected class EntryInfo
		{
			public readonly Type EntryType;
			private ConstructorInfo _ctorInfo;

			public EntryInfo(Type entryType)
				: this(entryType, false)
			{
			}

			public EntryInfo(Type entryType, bool resolveDefaultConstructor)
			{
				this.EntryType = entryType;
				if (resolveDefaultConstructor)
					this.ResolveDefaultConstructor();
			}

			/// <summary>
			/// Accepts a public or nonpublic constructor without parameters. A type without one
			/// throws here, so a lazily resolved type fails only when an entry of it is first
			/// created.
			/// </summary>
			public void ResolveDefaultConstructor()
			{
				const BindingFlags bf = BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.Instance;
				ConstructorInfo ctor = this.EntryType.GetConstructor(bf, null, Type.EmptyTypes, null);
				if (ctor == null)
					throw new InvalidOperationException(string.Format("Cannot instantiate entry of type '{0}'.", this.EntryType.FullName));
				_ctorInfo = ctor;
			}

			public ConstructorInfo ConstructorInfo
			{
				get
				{
					if (_ctorInfo == null)
						this.ResolveDefaultConstructor();
					return _ctorInfo;
				}
			}
		}

		/// <summary>
		/// Shared defaults, consulted after this container's own registrations, so a container can
		/// override a built-in name. Keys compare case-insensitively.
		/// </summary>
		private static Dictionary<string, EntryInfo> _builtinEntryTypeRegistrations;
		private static Dictionary<string, Type> _builtinStorageProviderTypeRegistrations;

		static NZipContainer()
		{
			_builtinEntryTypeRegistrations = new Dictionary<string, EntryInfo>(StringComparer.OrdinalIgnoreCase);
			_builtinEntryTypeRegistrations.Add("builtin://file", new EntryInfo(typeof(NZipFileEntry), true));

			_builtinStorageProviderTypeRegistrations = new Dictionary<string, Type>(StringComparer.OrdinalIgnoreCase);
			_builtinStorageProviderTypeRegistrations.Add("builtin://compression/deflate", typeof(CompressionStorageProvider));
		}

		private Stream _stream;
		private OpenModes _mode;
		/// <summary>
		/// _initCalled makes entry scanning run once; _closed blocks new data streams after
		/// Dispose.
		/// </summary>
		private bool _initCalled;
		private bool _closed;
		private NZipEntryCollection _entries;

		public NZipContainer(Stream stream, OpenModes mode)
		{
			_stream = stream;
			_mode = mode;

			_entryTypeStreamIndex = new StreamIndexedList<EntryInfo>();
			_storageProviderStreamIndex = new StreamIndexedTypeList();
		}

		/// <summary>
		/// Runs once, on the first use of Entries, LoadEntries or WriteDataStream. In read mode it
		/// walks the whole stream, skipping each data section so that the next header comes next.
		/// Entries whose type cannot be resolved come back null and are not added, but their data
		/// is still skipped.
		/// </summary>
		private void InitContainer()
		{
			if (!_initCalled)
			{
				_initCalled = true;
				_entries = new NZipEntryCollection(this);
				if (_mode == OpenModes.Read)
				{
					NZipEntry nextEntry = null;
					while (ReadNextEntry(out nextEntry))
					{
						if (nextEntry != null)
						{
							// Without a recorded position the entry's data cannot be opened later,
							// because OpenDataStream treats -1 as not available.
							if (_stream.CanSeek)
								nextEntry.InternalDataStartPosition = _stream.Position;
							_entries.InternalAdd(nextEntry);
						}
						EmbeddedStream.ReadToEnd(_stream);
					}
				}
			}
		}

		/// <summary>
		/// Returns false on an empty header stream, which is the marker WriteFinalNullEntry writes.
		/// Header bytes the entry did not consume are skipped so the stream is left at the data
		/// section.
		/// </summary>
		private bool ReadNextEntry(out NZipEntry nextEntry)
		{
			using (EmbeddedStream headerStream = new EmbeddedStream(_stream, EmbeddedStream.OpenModes.Read, false))
			{
				if (headerStream.AtEndOfStream)
				{
					nextEntry = null;
					return false;
				}
				nextEntry = this.ReadEntry(headerStream);
				headerStream.ReadToEnd();
			}
			return true;
		}

		/// <summary>
		/// Little-endian base-128: seven bits per byte, lowest first, with the high bit set on
		/// every byte but the last. Example: 300 (0x12C) writes 0xAC, then 300 &gt;&gt; 7 = 2
		/// writes 0x02.
		/// </summary>
		internal static void WritePositive7bitInteger(Stream stream, int value)
		{
			if (value < 0)
				throw new InvalidOperationException();
			uint v = (uint)value;
			while (v >= 0x80)
			{
				stream.WriteByte((byte)((v | 0x80) & 0xFF));
				v >>= 7;
			}
			stream.WriteByte((byte)v);
		}

		/// <summary>
		/// Reverses WritePositive7bitInteger, stopping at the first byte without the high bit; a
		/// stream ending mid-number throws EndOfStreamException. For 0xAC 0x02: 0x2C, then 2
		/// &lt;&lt; 7 = 256, total 300.
		/// </summary>
		internal static int ReadPositive7bitInteger(Stream stream)
		{
			int b;
			int result = 0;
			int shift = 0;
			do
			{
				b = stream.ReadByte();
				if (b < 0)
					throw new EndOfStreamException();
				result |= (b & 0x7F) << shift;
				shift += 7;
			} while ((b & 0x80) != 0);

			return result;
		}

		/// <summary>
		/// ToBinary packs the ticks and the DateTimeKind into one Int64, so FromBinary restores
		/// both.
		/// </summary>
		internal static void WriteDateTime(BinaryWriter writer, DateTime value)
		{
			writer.Write(value.ToBinary());
		}

		internal static DateTime ReadDateTime(BinaryReader reader)
		{
			return DateTime.FromBinary(reader.ReadInt64());
		}

		/// <summary>
		/// Header layout, mirrored by WriteEntry: type index, the type name only if this index is
		/// new to the stream, a nested stream with the provider count and each provider, then the
		/// entry's own fields. The provider stream is read to its end, so the entry's fields start
		/// in the right place even when the entry type is unknown.
		/// </summary>
		protected virtual NZipEntry ReadEntry(Stream headerStream)
		{
			int entryTypeIndex = ReadPositive7bitInteger(headerStream);
			EntryInfo entryInfo;
			// The index is registered even when the name resolves to null, so later entries of the
			// same unknown type, which carry only the index, are also skipped.
			if (!_entryTypeStreamIndex.TryGetItem(entryTypeIndex, out entryInfo))
			{
				// ReadString reads a 7-bit length prefix and UTF-8 bytes, matching
				// BinaryWriter.Write(string). Disposing the reader would close headerStream, so it
				// is left undisposed.
				BinaryReader reader = new BinaryReader(headerStream);
				string entryTypeNameFromStream = reader.ReadString();
				entryInfo = GetEntryInfoFromName(entryTypeNameFromStream);
				_entryTypeStreamIndex.RegisterItemIndex(entryTypeIndex, entryTypeNameFromStream, entryInfo);
			}

			StorageProviderCollection providers = null;
			using (EmbeddedStream providerStream = new EmbeddedStream(headerStream, EmbeddedStream.OpenModes.Read, false))
			{
				int providerCount = ReadPositive7bitInteger(providerStream);
				// A count of zero leaves providers null, matching WriteEntry, which writes zero
				// for an entry with no provider collection.
				if (providerCount != 0)
				{
					providers = new StorageProviderCollection(providerCount);
					for (int i = 0; i < providerCount; i++)
					{
						StorageProvider provider = this.DeserializeStorageProvider(providerStream);
						providers.Add(provider);
					}
				}
				providerStream.ReadToEnd();
			}

			if (entryInfo != null)
			{
				NZipEntry entry = this.InstantiateEntry(entryInfo);
				if (entry != null)
				{
					entry.SetOwner(this);
					entry.InternalStorageProviders = providers;
					entry.InternalDeserialize(headerStream);
					return entry;
				}
			}
			return null;
		}

		/// <summary>
		/// Goes through the cached constructor, so nonpublic parameterless constructors work.
		/// </summary>
		protected virtual NZipEntry InstantiateEntry(EntryInfo entryInfo)
		{
			return (NZipEntry)entryInfo.ConstructorInfo.Invoke(null);
		}

		/// <summary>
		/// Must stay in step with ReadEntry. GetIndex hands out 0, 1, 2, ... in order of first use,
		/// so the first entry of a new type writes 0 and its name, and a later entry of that type
		/// writes only 0.
		/// </summary>
		protected virtual void WriteEntry(Stream headerStream, NZipEntry entry)
		{
			bool isNew;
			int entryTypeIndex = _entryTypeStreamIndex.GetIndex(entry.IdentificationTypeName, out isNew);
			WritePositive7bitInteger(headerStream, entryTypeIndex);
			if (isNew)
				new BinaryWriter(headerStream).Write(entry.IdentificationTypeName);
			using (EmbeddedStream providerStream = new EmbeddedStream(headerStream, EmbeddedStream.OpenModes.Write, false))
			{
				if (entry.InternalStorageProviders == null)
				{
					WritePositive7bitInteger(providerStream, 0);
				}
				else
				{
					WritePositive7bitInteger(providerStream, entry.InternalStorageProviders.Count);
					foreach (StorageProvider provider in entry.InternalStorageProviders)
						this.SerializeStorageProvider(providerStream, provider);
				}
			}
			entry.InternalSerialize(this, headerStream);
		}

		/// <summary>
		/// Returns null for an unresolvable name instead of throwing, which is what lets ReadEntry
		/// skip unknown entries.
		/// </summary>
		protected virtual EntryInfo GetEntryInfoFromName(string entryTypeName)
		{
			EntryInfo entryInfo;
			if (this.TryGetEntryInfoFromName(entryTypeName, out entryInfo))
				return entryInfo;

			return null;
		}

		public void RegisterEntryType(Type entryType)
		{
			this.RegisterEntryType(NZipEntry.GetIdentificationTypeName(entryType), entryType);
		}

		/// <summary>
		/// Requires a concrete NZipEntry subclass; registering a name again replaces the earlier
		/// type. Registrations must be made before entries are first loaded, because all headers
		/// are read then.
		/// </summary>
		public void RegisterEntryType(string typeName, Type entryType)
		{
			if (!entryType.IsSubclassOf(typeof(NZipEntry)))
				throw new ArgumentException(string.Format("EntryType must inherit from {0}.", typeof(NZipEntry).FullName));
			if (entryType.IsAbstract)
				throw new ArgumentException(string.Format("{0} cannot be abstract.", entryType.FullName));
			if (_entryTypeRegistrations == null)
				_entryTypeRegistrations = new Dictionary<string, EntryInfo>(StringComparer.OrdinalIgnoreCase);
			_entryTypeRegistrations[typeName] = new EntryInfo(entryType);
		}

		/// <summary>
		/// Lookup order: this container's registrations, then the built-in names, then Type.GetType
		/// with case-insensitive matching, which accepts only a concrete NZipEntry subclass.
		/// </summary>
		private bool TryGetEntryInfoFromName(string entryTypeName, out EntryInfo entryInfo)
		{
			if (_entryTypeRegistrations != null && _entryTypeRegistrations.TryGetValue(entryTypeName, out entryInfo))
				return true;
			if (_builtinEntryTypeRegistrations.TryGetValue(entryTypeName, out entryInfo))
				return true;

			Type entryType = Type.GetType(entryTypeName, false, true);
			if (entryType == null || entryType.IsAbstract || !entryType.IsSubclassOf(typeof(NZipEntry)))
			{
				entryInfo = null;
				return false;
			}

			entryInfo = new EntryInfo(entryType);
			return true;
		}

		public void LoadEntries()
		{
			this.InitContainer();
		}

		public NZipEntryCollection Entries
		{
			get
			{
				this.InitContainer();
				return _entries;
			}
		}

		internal Stream Stream
		{
			get { return _stream; }
		}

		/// <summary>
		/// Requires read mode, an entry owned by this container with a recorded start, and no
		/// unfinished read stream; a previous stream that has reached its end does not block a new
		/// one. Seeking back lets entries be read in any order.
		/// </summary>
		internal Stream OpenDataStream(NZipEntry entry)
		{
			if (_closed)
				throw new InvalidOperationException();
			if (_mode != OpenModes.Read)
				throw new InvalidOperationException();
			if (!ReferenceEquals(entry.Owner, this) || entry.InternalDataStartPosition == -1L)
				throw new InvalidOperationException();
			if (_currentReadStream != null && !_currentReadStream.AtEndOfStream)
				throw new InvalidOperationException("Another entry is currently being read.");

			_stream.Position = entry.InternalDataStartPosition;
			_currentReadStream = new EntryDataReadStream(this);
			return _currentReadStream;
		}

		/// <summary>
		/// Called by EntryDataReadStream when it is disposed.
		/// </summary>
		private void ReadStreamClosed(EntryDataReadStream readStream)
		{
			_currentReadStream = null;
		}
		private EntryDataReadStream _currentReadStream;

		/// <summary>
		/// Adds the entry and writes its header at once, then returns the stream its data goes
		/// into. That stream must be disposed before the next call, because headers and data follow
		/// one another on the same underlying stream.
		/// </summary>
		internal Stream WriteDataStream(NZipEntry entry)
		{
			if (_closed)
				throw new InvalidOperationException();
			if (_mode != OpenModes.Write)
				throw new InvalidOperationException();
			if (_currentWriteStream != null)
				throw new ApplicationException("Another entry is currently being written to this container.");

			this.InitContainer();
			_entries.InternalAdd(entry);

			using (EmbeddedStream headerStream = new EmbeddedStream(_stream, EmbeddedStream.OpenModes.Write, false))
			{
				this.WriteEntry(headerStream, entry);
			}

			_currentWriteStream = new EntryDataWriteStream(this);
			return _currentWriteStream;
		}

		private void WriteStreamClosed(EntryDataWriteStream writeStream)
		{
			_currentWriteStream = null;
		}
		private EntryDataWriteStream _currentWriteStream;

		/// <summary>
		/// An empty embedded stream is the end marker that ReadNextEntry checks for.
		/// </summary>
		private void WriteFinalNullEntry()
		{
			// write empty entry header
			using (new EmbeddedStream(_stream, EmbeddedStream.OpenModes.Write, false))
			{
			}
			_stream.Flush();
		}

		#region IDisposable Members

		public void Dispose()
		{
			this.Dispose(true);
			GC.SuppressFinalize(this);
		}

		~NZipContainer()
		{
			this.Dispose(false);
		}

		/// <summary>
		/// Only an explicit Dispose writes the end marker; the finalizer passes false and does
		/// nothing. The container stream is released but not closed, so the caller still owns it.
		/// </summary>
		protected virtual void Dispose(bool disposing)
		{
			if (disposing && !_closed)
			{
				_closed = true;
				if (_mode == OpenModes.Write)
					this.WriteFinalNullEntry();
				_stream = null;
			}
		}

		#endregion

		/// <summary>
		/// Read-only to callers; only the container adds entries, in stream order.
		/// </summary>
		public class NZipEntryCollection
			: ReadOnlyCollection<NZipEntry>
		{
			private NZipContainer _owner;

			internal NZipEntryCollection(NZipContainer owner)
				: base(new List<NZipEntry>())
			{
				_owner = owner;
			}

			internal void InternalAdd(NZipEntry entry)
			{
				this.Items.Add(entry);
			}
		}

		#region StreamIndexedList code

		/// <summary>
		/// Maps type names to the indexes written in the stream. On the write side GetIndex assigns
		/// indexes; on the read side RegisterItemIndex records them as they are met. _list stays
		/// sorted by index for lookup by number, and _dictionary gives case-insensitive lookup by
		/// name.
		/// </summary>
		private class StreamIndexedList<T>
		{
			private class ListItem<TItem>
			{
				public readonly string Name;
				public readonly int Index;
				public TItem Item;

				public ListItem(string name, int index)
				{
					this.Name = name;
					this.Index = index;
				}

				public static readonly IComparer<ListItem<TItem>> IndexSearchComparer = new InternalIndexSearchComparer();

				private class InternalIndexSearchComparer
					: IComparer<ListItem<TItem>>
				{
					public int Compare(ListItem<TItem> x, ListItem<TItem> y)
					{
						int i = x.Index;
						return i.CompareTo(y.Index);
					}
				}
			}

			private List<ListItem<T>> _list;
			private Dictionary<string, ListItem<T>> _dictionary;

			public StreamIndexedList()
			{
				_dictionary = new Dictionary<string, ListItem<T>>(StringComparer.OrdinalIgnoreCase);
				_list = new List<ListItem<T>>();
			}

			public int GetIndex(string name, out bool isNew)
			{
				ListItem<T> item;
				if (!_dictionary.TryGetValue(name, out item))
				{
					// New indexes equal the current count, so they stay dense and ascending.
					item = new ListItem<T>(name, _list.Count);
					_dictionary.Add(name, item);
					_list.Add(item);
					isNew = true;
				}
				else
					isNew = false;
				return item.Index;
			}

			/// <summary>
			/// Example with indexes 0, 1, 3 and a search for 2: the scan stops at 3 because the
			/// list is sorted, so i stays -1 and false is returned. BinarySearch likewise returns a
			/// negative value when the index is absent.
			/// </summary>
			public bool TryGetItem(int index, out T item)
			{
				int i = -1;
				if (_list.Count <= 10)
				{
					// for small lists just search linearly
					for (int j = 0; j < _list.Count; j++)
					{
						int jIndex = _list[j].Index;
						if (jIndex == index)
						{
							i = j;
							break;
						}
						else if (jIndex > index)
							break;
					}
				}
				else
				{
					// search
					i = _list.BinarySearch(new ListItem<T>(null, index), ListItem<T>.IndexSearchComparer);
				}
				if (i < 0)
				{
					item = default(T);
					return false;
				}
				item = _list[i].Item;
				return true;
			}

			/// <summary>
			/// Inserts before the first larger index to keep _list sorted. A repeated index throws
			/// InvalidOperationException, and a repeated name makes Dictionary.Add throw.
			/// </summary>
			public void RegisterItemIndex(int index, string name, T item)
			{
				ListItem<T> newItem = new ListItem<T>(name, index);
				newItem.Item = item;
				_dictionary.Add(name, newItem);
				for (int j = 0; j < _list.Count; j++)
				{
					int jIndex = _list[j].Index;
					if (index < jIndex)
					{
						// insert
						_list.Insert(j, newItem);
						return;
					}
					else if (jIndex == index)
						throw new InvalidOperationException();
				}
				_list.Add(newItem);
			}
		}

		#endregion

		/// <summary>
		/// Data stream for one read entry; disposing it clears the container's current read stream.
		/// </summary>
		private class EntryDataReadStream
			: EmbeddedStream
		{
			private NZipContainer _owner;

			public EntryDataReadStream(NZipContainer owner)
				: base(owner.Stream, EmbeddedStream.OpenModes.Read, false)
			{
				_owner = owner;
			}

			protected override void Dispose(bool disposing)
			{
				base.Dispose(disposing);
				if (disposing && _owner != null)
				{
					_owner.ReadStreamClosed(this);
					_owner = null;
				}
			}
		}

		/// <summary>
		/// Data stream for one written entry; disposing it lets the container accept the next
		/// entry.
		/// </summary>
		private class EntryDataWriteStream
			: EmbeddedStream
		{
			private NZipContainer _owner;

			public EntryDataWriteStream(NZipContainer owner)
				: base(owner.Stream, EmbeddedStream.OpenModes.Write, false)
			{
				_owner = owner;
			}

			protected override void Dispose(bool disposing)
			{
				base.Dispose(disposing);
				if (disposing && _owner != null)
				{
					_owner.WriteStreamClosed(this);
					_owner = null;
				}
			}
		}

		#region Storage Provider Handling

		/// <summary>
		/// Each provider gets its own nested stream holding its type index, its name on first use,
		/// and its data, so DeserializeStorageProvider can skip whatever the provider leaves
		/// unread.
		/// </summary>
		internal void SerializeStorageProvider(Stream stream, StorageProvider provider)
		{
			using (EmbeddedStream providerStream = new EmbeddedStream(stream, EmbeddedStream.OpenModes.Write, false))
			{
				bool isNew;
				int typeIndex = _storageProviderStreamIndex.GetIndex(provider.IdentificationTypeName, out isNew);
				NZipContainer.WritePositive7bitInteger(providerStream, typeIndex);
				if (isNew)
					new BinaryWriter(providerStream).Write(provider.IdentificationTypeName);
				provider.InternalSerialize(providerStream);
			}
		}

		/// <summary>
		/// Unlike an unknown entry type, which is skipped, an unresolvable provider type throws
		/// InvalidOperationException.
		/// </summary>
		internal StorageProvider DeserializeStorageProvider(Stream stream)
		{
			using (EmbeddedStream providerStream = new EmbeddedStream(stream, EmbeddedStream.OpenModes.Read, false))
			{
				int typeIndex = NZipContainer.ReadPositive7bitInteger(providerStream);
				Type providerType;
				if (!_storageProviderStreamIndex.TryGetItem(typeIndex, out providerType))
				{
					BinaryReader reader = new BinaryReader(providerStream);
					string typeName = reader.ReadString();
					providerType = this.GetStorageProviderTypeFromName(typeName);
					_storageProviderStreamIndex.RegisterItemIndex(typeIndex, typeName, providerType);
				}

				if (providerType == null)
					throw new InvalidOperationException("Unknown storage provider in container.");

				StorageProvider provider = this.InstantiateStorageProvider(providerType);
				provider.InternalDeserialize(providerStream);
				providerStream.ReadToEnd();
				return provider;
			}
		}

		/// <summary>
		/// Activator.CreateInstance(Type) needs a public parameterless constructor, whereas entries
		/// may use a nonpublic one.
		/// </summary>
		protected virtual StorageProvider InstantiateStorageProvider(Type providerType)
		{
			return (StorageProvider)Activator.CreateInstance(providerType);
		}

		protected virtual Type GetStorageProviderTypeFromName(string providerTypeName)
		{
			Type providerType;
			if (this.TryGetStorageProviderTypeFromName(providerTypeName, out providerType))
				return providerType;

			return null;
		}

		public void RegisterStorageProviderType(Type providerType)
		{
			// The key comes from NZipEntry.GetIdentificationTypeName, the same helper used for
			// entry types.
			this.RegisterStorageProviderType(NZipEntry.GetIdentificationTypeName(providerType), providerType);
		}

		/// <summary>
		/// Requires a concrete StorageProvider subclass; a later registration replaces an earlier
		/// one with the same name.
		/// </summary>
		public void RegisterStorageProviderType(string typeName, Type providerType)
		{
			if (!providerType.IsSubclassOf(typeof(StorageProvider)))
				throw new ArgumentException(string.Format("ProviderType must inherit from {0}.", typeof(StorageProvider).FullName));
			if (providerType.IsAbstract)
				throw new ArgumentException(string.Format("{0} cannot be abstract.", providerType.FullName));
			if (_storageProviderTypeRegistrations == null)
				_storageProviderTypeRegistrations = new Dictionary<string, Type>(StringComparer.OrdinalIgnoreCase);
			_storageProviderTypeRegistrations[typeName] = providerType;
		}

		/// <summary>
		/// Same three-step lookup as TryGetEntryInfoFromName, checked against StorageProvider.
		/// </summary>
		private bool TryGetStorageProviderTypeFromName(string providerTypeName, out Type providerType)
		{
			if (_storageProviderTypeRegistrations != null && _storageProviderTypeRegistrations.TryGetValue(providerTypeName, out providerType))
				return true;
			if (_builtinStorageProviderTypeRegistrations.TryGetValue(providerTypeName, out providerType))
				return true;

			providerType = Type.GetType(providerTypeName, false, true);
			if (providerType == null || providerType.IsAbstract || !providerType.IsSubclassOf(typeof(StorageProvider)))
			{
				providerType = null;
				return false;
			}
			return true;
		}

		private class StreamIndexedTypeList
			: StreamIndexedList<Type>
		{
		}
		#endregion

		private Dictionary<string, EntryInfo> _entryTypeRegistrations;
		/// <summary>
		/// Per-stream index tables created in the constructor, separate from the registrations,
		/// which map names to types for the whole container.
		/// </summary>
		private StreamIndexedList<EntryInfo> _entryTypeStreamIndex;

		private Dictionary<string, Type> _storageProviderTypeRegistrations;
		private StreamIndexedTypeList _storageProviderStreamIndex;
	}
}
