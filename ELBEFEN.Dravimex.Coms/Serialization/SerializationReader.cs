using System;
using System.IO;
using System.Xml;
using System.Reflection;
using ELBEFEN.Dravimex.DataObjects;


namespace ELBEFEN.Dravimex.Coms.Serialization
{
	/// <summary>
	/// Reads serializable objects from a source reader.
	/// This class is not thread-safe.
	/// </summary>
	public abstract class SerializationReader : ISerializationReader
	{
		/// <summary>
		/// When implemented in a derived class, gets the type of the reading this instance implements.
		/// Implemented as a read-only property and not a public field to force derived class to implement it and not override the value.
		/// </summary>
		public abstract SerializationTypes		SerializationType { get; }

		/// <summary>
		/// When implemented in a derived class, enters a context.
		/// The context can be a Xml tag or binary nested section.
		/// </summary>
		/// <param name="name">Context's name.</param>
		/// <returns>True if context was entered; false if context is null.</returns>
		public abstract bool	EnterContext(string name);

		/// <summary>
		/// When implemented in a derived class, exits a context.
		/// The context can be a Xml tag or binary nested section.
		/// </summary>
		public abstract void	ExitContext();

		/// <summary>
		/// When implemented in a derived class, reads a string value.
		/// </summary>
		/// <param name="name"></param>
		/// <param name="defaultValue"></param>
		/// <returns>String value read from the stream.</returns>
		public abstract string	ReadString(string name, string defaultValue);
		/// <summary>Read a the short value previously written by the WriteShort method.</summary>
		/// <param name="name">The name of the value.</param>
		/// <param name="defaultValue">The default value to be assumed if a value is not found in the reader.</param>
		/// <returns>The value read from the stream.</returns>
		public abstract short			ReadShort(String name, short defaultValue);
		/// <summary>Read a the integer value previously written by the WriteInteger method.</summary>
		/// <param name="name">The name of the value.</param>
		/// <param name="defaultValue">The default value to be assumed if a value is not found in the reader.</param>
		/// <returns>The value read from the stream.</returns>
		public abstract int			ReadInteger(String name, int defaultValue);
		/// <summary>Read a the long value previously written by the WriteLong method.</summary>
		/// <param name="name">The name of the value.</param>
		/// <param name="defaultValue">The default value to be assumed if a value is not found in the reader.</param>
		/// <returns>The value read from the stream.</returns>
		public abstract long			ReadLong(String name, long defaultValue);
		/// <summary>Read a the long value previously written by the WriteUInt64 method.</summary>
		/// <returns>The value read from the stream.</returns>
		public abstract ulong			ReadUInt64();
		/// <summary>Read a the decimal value previously written by the WriteDecimal method.</summary>
		/// <param name="name">The name of the value.</param>
		/// <param name="defaultValue">The default value to be assumed if a value is not found in the reader.</param>
		/// <returns>The value read from the stream.</returns>
		public abstract decimal		ReadDecimal(String name, decimal defaultValue);
		/// <summary>Read a the double value previously written by the WriteDouble method.</summary>
		/// <param name="name">The name of the value.</param>
		/// <param name="defaultValue">The default value to be assumed if a value is not found in the reader.</param>
		/// <returns>The value read from the stream.</returns>
		public abstract double			ReadDouble(String name, double defaultValue);
		/// <summary>Read a the byte value previously written by the WriteByte method.</summary>
		/// <param name="name">The name of the value.</param>
		/// <param name="defaultValue">The default value to be assumed if a value is not found in the reader.</param>
		/// <returns>The value read from the stream.</returns>
		public abstract byte			ReadByte(String name, byte defaultValue);
		/// <summary>Read a the bool value previously written by the WriteBoolean method.</summary>
		/// <param name="name">The name of the value.</param>
		/// <param name="defaultValue">The default value to be assumed if a value is not found in the reader.</param>
		/// <returns>The value read from the stream.</returns>
		public abstract bool			ReadBoolean(String name, bool defaultValue);
		/// <summary>Read a the DateTime value previously written by the WriteDateTime method.</summary>
		/// <param name="name">The name of the value.</param>
		/// <param name="defaultValue">The default value to be assumed if a value is not found in the reader.</param>
		/// <returns>The value read from the stream.</returns>
		public abstract DateTime		ReadDateTime(String name, DateTime defaultValue);
		/// <summary>Read a data value from the serialization stream.</summary>
		/// <param name="name">The name of the value.</param>
		/// <param name="fldType">The type of the field.</param>
		/// <param name="defaultValue">The default value to be assumed if a value is not found in the reader.</param>
		/// <returns>The value read from the stream.</returns>
		public abstract object			ReadDataValue(String name, int fldType, object defaultValue);
		/// <summary>Read a UID previously written by the WriteUID method.</summary>
		/// <returns>The UID read from the stream.</returns>
		public abstract UID				ReadUID();
		/// <summary>Read an Enum object from a stream, preserving its type information.</summary>
		/// <param name="name">The name of the value.</param>
		/// <param name="enumType">The type of the Enum to be read.</param>
		/// <param name="defaultValue">The default value to be assumed if a value is not found in the reader.</param>
		/// <returns>The value read from the stream.</returns>
		public abstract object			ReadEnumValue(String name, Type enumType, object defaultValue);
		/// <summary>Read an Enum object from a stream.</summary>
		/// <param name="name">The name of the value.</param>
		/// <param name="enumType">The type of the Enum to be read.</param>
		/// <param name="defaultValue">The default value to be assumed if a value is not found in the reader.</param>
		/// <returns>The value read from the stream.</returns>
		public abstract object			ReadEnumInteger(String name, Type enumType, object defaultValue);
		/// <summary>Read a object previously written by the WriteObject method.</summary>
		/// <param name="name">The name of the value.</param>
		/// <param name="defaultValue">The default value to be assumed if a value is not found in the reader.</param>
		/// <returns>An object decorated by the Serializable attribute.</returns>
		public abstract object			ReadObject(String name, object defaultValue);

		/// <summary>
		/// When implemented in a derived class, reads a byte array from the stream.
		/// </summary>
		/// <param name="name">The name of the value.</param>
		/// <returns>Value read from stream.</returns>
		public abstract byte []			ReadByteArray(string name);

		/// <summary>
		/// When implemented in a derived class, reads a byte array from the stream
		/// assuming that this value was not written with a length value before it.
		/// It must therefore know how many bytes to read.
		/// </summary>
		/// <param name="length">Nunber of bytes to read.</param>
		/// <returns>Value read from stream.</returns>
		public abstract byte []			ReadByteArrayWithLength(int length);

		/// <summary>
		/// When implemented in a derived class, reads the raw bytes from the underlying stream.
		/// This method is used by the Stream class to extract the stream.
		/// </summary>
		/// <param name="count">Number of bytes to read.</param>
		/// <returns>Bytes read from stream.</returns>
		internal abstract byte []		ReadBytes(int count);

		/// <summary>
		/// Reads an array of objects from the stream.
		/// The array is optimized for storing daya types.
		/// </summary>
		/// <param name="name">Array's name.</param>
		/// <returns>Array read from the stream.</returns>
		public abstract Array			ReadArray(string name);

		/// <summary>Attempts to find in the reader an object that has already been serialized and returns true in this case.</summary>
		/// <param name="name">The name of the value.</param>
		/// <param name="object">Out value to receive cached object if found.</param>
		/// <typeparam name="T">Type of the object.</typeparam>
		/// <returns>True if an object matching the specified type has been found in the reader; otherwise returns false.</returns>
		public abstract bool		IsSerializableObjectCached<T>(string name, ref T @object);

		/// <summary>When implemented in a derived class, sets the object just deserialized.</summary>
		/// <param name="object">Object deserialized.</param>
		/// <param name="state">Optional state object.</param>
		public abstract void		SetSerializableObject(ISerializableEx @object, object state);

		/// <summary>When implemented in a derived class, deserializes an object.</summary>
		/// <param name="name">The name of the value.</param>
		/// <param name="type">Type of the object to be deserialized.</param>
		/// <param name="state">Optional state object.</param>
		/// <returns>Object just deserialized.</returns>
		public abstract ISerializableEx ReadSerializableObject(string name, Type type, object state);
		/// <summary>
		/// When implemented in a derived class, sets the object just serialized using the name.
		/// The name is usually useful in resolving the object by some XPath queries.
		/// </summary>
		/// <param name="name">Name of the value.</param>
		/// <param name="object">Object deserialized.</param>
		/// <param name="state">Optional state object.</param>
		public abstract void SetSerializableObject(string name, ref ISerializableEx @object, object state);

		/// <summary>When implemented in a derived class, reads a serializable Xml Element from the stream.</summary>
		/// <param name="name">Name of the value.</param>
		/// <param name="document">A sample Xml Document used to create the element.</param>
		/// <returns>An Xml Element read from the linked document.</returns>
		public abstract XmlElement		ReadXmlElement(string name, XmlDocument document);

		/// <summary>
		/// When implemented in a derived class, reads a list from the stream.
		/// </summary>
		/// <param name="itemName">Item name.</param>
		/// <param name="itemCount">Count of items in the list.</param>
		public abstract void			BeginListContext(string itemName, ref int itemCount);
		/// <summary>
		/// When implemented in a derived class, ends a Array context.
		/// </summary>
		public abstract void			EndListContext();

		/// <summary>
		/// When implemented in a derived class, starts a list item context.
		/// </summary>
		public abstract void			BeginListItemContext();
		/// <summary>
		/// When implemented in a derived class, ends a Array item context.
		/// </summary>
		public abstract void			EndListItemContext();

		/// <summary>When implemented in a derived class, deserializes an object whose type is abstract but instances are derived.</summary>
		/// <param name="expectedType">Type of the object to be deserialized.</param>
		/// <param name="state">Optional state object.</param>
		/// <returns>Object just deserialized.</returns>
		public abstract ISerializableEx ReadSerializableAbstractObject(Type expectedType, object state);

		/// <summary>
		/// Starts the deserialization of the object back from the binary stream.
		/// </summary>
		/// <typeparam name="T">Type of the returned object.</typeparam>
		/// <returns>Instance of the object deserialization.</returns>
		public abstract T		StartDeserialization<T>() where T : ISerializableEx;

		/// <summary>
		/// Do not allow other classes to derive for this!
		/// </summary>
		internal SerializationReader()
		{
		}		

		#region Extend ISerializationReader members

		public virtual int			ReadPositiveInteger(string name, int defaultValue) {
			return ReadInteger(name, defaultValue);
		}

		/// <summary>
		/// Read a value previously written by the WritePositiveLong method.
		/// </summary>
		/// <param name="name">The name of the value.</param>
		/// <param name="defaultValue">The default value to be assumed if a value is not found in the reader.</param>
		/// <returns>A number value read from the serialization reader.</returns>
		public virtual long			ReadPositiveLong(string name, long defaultValue) {
			return ReadLong(name, defaultValue);
		}

		/// <summary>
		/// Reads an enumeration from the stream.
		/// </summary>
		/// <typeparam name="T">Type of the enumeration.</typeparam>
		/// <param name="name">The name of the value.</param>
		/// <param name="defaultValue">The default value to be assumed if a value is not found in the reader.</param>
		/// <returns>Value value read from serialization stream.</returns>
		public T					ReadEnumValue<T>(string name, T defaultValue) {
			Type				enumType = typeof(T);

			return (T) ReadEnumValue(name, enumType, defaultValue);
		}

		/// <summary>
		/// Reads an enumeration from the stream.
		/// </summary>
		/// <typeparam name="T">Type of the enumeration.</typeparam>
		/// <returns>Value value read from serialization stream.</returns>
		public T					ReadEnumValue<T>() {
			Type				enumType = typeof(T);

			return (T) ReadEnumValue(null, enumType, null);
		}

		public object				ReadEnumValue(System.Type enumType) {
			return ReadEnumValue(null, enumType, null);
		}

		/// <summary>
		/// Read a value previously written by the WriteEnum method.
		/// </summary>
		/// <param name="enumType">Enumeration's type.</param>
		/// <returns>A object of type Enum instead or null if object is not read.</returns>
		public object				ReadEnumInteger(Type enumType) {
			return ReadEnumInteger(null, enumType, null);
		}

		/// <summary>
		/// Read a value previously written by the WriteEnum method.
		/// </summary>
		/// <param name="name">The name of the value.</param>
		/// <param name="defaultValue">The default value to be assumed if a value is not found in the reader.</param>
		/// <typeparam name="T">Type of the enumeration.</typeparam>
		/// <returns>A object of type T (derived from Enum) instead.</returns>
		public T					ReadEnumInteger<T>(String name, T defaultValue) {
			Type				enumType = typeof(T);

			return (T) ReadEnumInteger(name, enumType, defaultValue);
		}

		/// <summary>
		/// Read a value previously written by the WriteEnum method.
		/// </summary>
		/// <typeparam name="T">Type of the enumeration.</typeparam>
		/// <returns>A object of type T (derived from Enum) instead.</returns>
		public T					ReadEnumInteger<T>() {
			Type				enumType = typeof(T);

			return (T) ReadEnumInteger((string) null, enumType, null);
		}

		/// <summary>
		/// Reads a <see cref="System.Type"/> value from the stream.
		/// </summary>
		/// <returns>Required Type.</returns>
		public System.Type			ReadSystemType() {
			return ReadSystemType(null);
		}

		/// <summary>
		/// Reads a <see cref="System.Type"/> value from the stream.
		/// </summary>
		/// <param name="name">The name of the value.</param>
		/// <returns>Required Type.</returns>
		public virtual System.Type	ReadSystemType(string name) {
			string		typeName = ReadString(name, null);

			return string.IsNullOrEmpty(typeName) ? null : GetTypeFromName(typeName);
		}

		/// <summary>
		/// Reads a byte array from the stream.
		/// </summary>
		/// <returns>Value read from stream.</returns>
		public byte[] 		ReadByteArray() {
			return ReadByteArray(null);
		}

		/// <summary>
		/// Reads a strongly typed array of values from the stream.
		/// </summary>
		/// <returns>Array read from stream.</returns>
		public Array		ReadArray() {
			return ReadArray(null);
		}

		bool 		ISerializationReader.IsSerializableObjectCached<T>(ref T value) {
			return IsSerializableObjectCached<T>(null, ref value);
		}

		/// <summary>Sets the object just deserialized.</summary>
		/// <param name="object">Object deserialized.</param>
		public virtual void		SetSerializableObject(ISerializableEx @object) {
			SetSerializableObject(@object, null);
		}

		void	ISerializationReader.SetSerializableObject(object value) {
			SetSerializableObject((ISerializableEx) value);
		}

		/// <summary>Deserializes an object.</summary>
		/// <param name="name">The name of the value.</param>
		/// <param name="type">Type of the object.</param>
		/// <returns>Object just deserialized.</returns>
		public virtual ISerializableEx ReadSerializableObject(string name, Type type) {
			return ReadSerializableObject(name, type, null);
		}

		/// <summary>
		/// Sets the object just serialized using the name.
		/// The name is usually useful in resolving the object by some XPath queries.
		/// </summary>
		/// <param name="name">Name of the value.</param>
		/// <param name="object">Object deserialized.</param>
		public virtual void SetSerializableObject(string name, ref ISerializableEx @object) {
			SetSerializableObject(name, ref @object, null);
		}
		public virtual XmlDocument ReadXmlDocument(string name)
		{
			XmlDocument		document = new XmlDocument();

			ReadXmlDocument(name, document);

			return document;
		}

		private void		ReadXmlDocument(string name, XmlDocument document)
		{
			XmlElement		rootEl = ReadXmlElement(name, document);

			document.AppendChild(rootEl);
		}

		/// <summary>
		/// Reads a signle Xml attribute from the stream.
		/// </summary>
		/// <param name="name">Attribute's name.</param>
		/// <param name="document">Document to which the Xml attribute belongs.</param>
		/// <returns>Attribute read from stream.</returns>
		public virtual XmlAttribute	ReadXmlAttribute(string name, XmlDocument document)
		{
			if (EnterContext(name)) {
				try {
					XmlAttribute		attr = document.CreateAttribute(
						ReadString("Prefix", null),
						ReadString("LocalName", null),
						ReadString("NamespaceUri", null));

					attr.InnerText	= ReadString("InnerText", null);

					return attr;
				}
				finally {
					ExitContext();
				}
			}
			else {
				return null;
			}
		}

		/// <summary>
		/// Reads a assembly from the serialized stream.
		/// The assembly is read by its byte codes.
		/// </summary>
		/// <returns>Assembly read from the stream.</returns>
		public Assembly				ReadAssembly() {
			return ReadAssembly(null);
		}

		/// <summary>
		/// Reads a assembly from the serialized stream.
		/// The assembly is read by its byte codes.
		/// </summary>
		/// <param name="name">Assembly store name.</param>
		/// <returns>Assembly read from the stream.</returns>
		public Assembly		ReadAssembly(string name)
		{
			return Assembly.Load(ReadByteArray(name));
		}

		/// <summary>
		/// Reads a assembly from the serialized stream.
		/// The assembly is opened for reflection only.
		/// </summary>
		/// <param name="name">Assembly store name.</param>
		/// <returns>Assembly read from the stream.</returns>
		public Assembly		ReadReflectionOnlyAssembly(string name)
		{
			return Assembly.ReflectionOnlyLoad(ReadByteArray(name));
		}

		/// <summary>
		/// Guesses the type from the its name.
		/// This method uses the type throw option to reflect from the core library.
		/// <para>
		/// If the type name contains the assembly name it's part of, it can reflect runtime type too.
		/// </para>
		/// </summary>
		/// <param name="typeName">Name of the type to be found.</param>
		/// <returns>Guessed type.</returns>
		protected Type		GetTypeFromName(string typeName) {
			return typeName == null ? null : 
				Type.GetType(typeName, true, true);
		}

		protected string	GetFullTypeName(string typeName) {
            int 	index = typeName.IndexOf(',');

			return index == -1 ? typeName : typeName.Substring(0, index);
		}

		#endregion

		#region ISerializationReader mebmers

		/// <summary>Shortcut to read a value previously written by the WriteString method.</summary>
		/// <returns>String value found in the serialization stream.</returns>
		public string ReadString()
		{
			return ReadString(null, null);
		}

		/// <summary>Read a the short value previously written by the WriteShort method.</summary>
		/// <returns>The value read from the stream.</returns>
		public short ReadShort()
		{
			return ReadShort(null, 0);
		}

		/// <summary>Read a the integer value previously written by the WriteInteger method.</summary>
		/// <returns>The value read from the stream.</returns>
		public int ReadInteger()
		{
			return ReadInteger(null, 0);
		}

		/// <summary>
		/// Read a value previously written by the WritePositiveInteger method.
		/// </summary>
		/// <returns>A value read from the serialization stream.</returns>
		public int ReadPositiveInteger()
		{
			return ReadPositiveInteger(null, 0);
		}

		/// <summary>Read a the long value previously written by the WriteLong method.</summary>
		/// <returns>The value read from the stream.</returns>
		public long ReadLong()
		{
			return ReadLong(null, 0);
		}

		/// <summary>
		/// Read a value previously written by the WritePositiveLong method.
		/// </summary>
		/// <returns>A value read from the serialization stream.</returns>
		public long ReadPositiveLong()
		{
			return ReadPositiveLong(null, 0);
		}

		/// <summary>Read a the decimal value previously written by the WriteDecimal method.</summary>
		/// <returns>The value read from the stream.</returns>
		public decimal ReadDecimal()
		{
			return ReadDecimal(null, 0);
		}

		/// <summary>Read a the double value previously written by the WriteDouble method.</summary>
		/// <returns>The value read from the stream.</returns>
		public double ReadDouble()
		{
			return ReadDouble(null, 0);
		}

		/// <summary>Read a the byte value previously written by the WriteByte method.</summary>
		/// <returns>The value read from the stream.</returns>
		public byte ReadByte()
		{
			return ReadByte(null, 0);
		}

		/// <summary>Read a the bool value previously written by the WriteBoolean method.</summary>
		/// <returns>The value read from the stream.</returns>
		public bool ReadBoolean()
		{
			return ReadBoolean(null, false);
		}

		/// <summary>Read a the DateTime value previously written by the WriteDateTime method.</summary>
		/// <returns>The value read from the stream.</returns>
		public DateTime ReadDateTime()
		{
			return ReadDateTime(null, DateTime.MinValue);
		}

		/// <summary>Read a data value from the serialization stream.</summary>
		/// <param name="fldType">The type of the field.</param>
		/// <returns>The value read from the stream.</returns>
		public object ReadDataValue(int fldType)
		{
			return ReadDataValue(null, fldType, null);
		}

		/// <summary>Read a object previously written by the WriteObject method.</summary>
		/// <returns>An object decorated by the Serializable attribute.</returns>
		public object ReadObject()
		{
			return ReadObject(null, null);
		}

		/// <summary>Read a object previously written by the WriteObject method.</summary>
		/// <typeparam name="T">The type of the object.</typeparam>
		/// <returns>An object decorated by the Serializable attribute.</returns>
		public T	ReadObject<T>()
		{
			return ReadObject<T>(null);
		}

		/// <summary>Read a object previously written by the WriteObject method.</summary>
		/// <param name="name">The name of the value.</param>
		/// <typeparam name="T">The type of the object.</typeparam>
		/// <returns>An object decorated by the Serializable attribute.</returns>
		public T	ReadObject<T>(string name)
		{
			return (T) ReadObject(name, null);
		}

		/// <summary>Read a object previously written by the WriteObject method.</summary>
		/// <param name="type">Type of the object.</param>
		/// <returns>An object decorated by the Serializable attribute.</returns>
		public ISerializableEx ReadSerializableObject(Type type)
		{
			return ReadSerializableObject(null, type, null);
		}

		/// <summary>Read a object previously written by the WriteObject method.</summary>
		/// <param name="type">Type of the object.</param>
		/// <param name="state">Optional state object.</param>
		/// <returns>An object decorated by the Serializable attribute.</returns>
		public ISerializableEx ReadSerializableObject(Type type, object state)
		{
			return ReadSerializableObject(null, type, state);
		}

		/// <summary>Read a object previously written by the WriteObject method.</summary>
		/// <typeparam name="T">Type of the object.</typeparam>
		/// <returns>An object decorated by the Serializable attribute.</returns>
		public T	ReadSerializableObject<T>()
		{
			return ReadSerializableObject<T>(null, null);
		}

		/// <summary>Read a object previously written by the WriteObject method.</summary>
		/// <param name="name">Name of the value.</param>
		/// <typeparam name="T">Type of the object.</typeparam>
		/// <returns>An object decorated by the Serializable attribute.</returns>
		public T	ReadSerializableObject<T>(string name)
		{
			return ReadSerializableObject<T>(name, null);
		}

		/// <summary>Read a object previously written by the WriteObject method.</summary>
		/// <param name="state">Optional state object.</param>
		/// <typeparam name="T">Type of the object.</typeparam>
		/// <returns>An object decorated by the Serializable attribute.</returns>
		public T	ReadSerializableObject<T>(object state)
		{
			return ReadSerializableObject<T>(null, state);
		}

		/// <summary>Read a object previously written by the WriteObject method.</summary>
		/// <param name="name">Name of the value.</param>
		/// <param name="state">Optional state object.</param>
		/// <typeparam name="T">Type of the object.</typeparam>
		/// <returns>An object decorated by the Serializable attribute.</returns>
		public T	ReadSerializableObject<T>(string name, object state)
		{
			Type		type = typeof(T);

			return (T) ReadSerializableObject(name, type, state);
		}

		/// <summary>Read a object previously written by the WriteObject method.</summary>
		/// <returns>An object decorated by the Serializable attribute.</returns>
		public ISerializableEx ReadSerializableAbstractObject()
		{
			return ReadSerializableAbstractObject(null);
		}

		/// <summary>Read a object previously written by the WriteObject method.</summary>
		/// <typeparam name="T">Type of the object.</typeparam>
		/// <returns>An object decorated by the Serializable attribute.</returns>
		public T	ReadSerializableAbstractObject<T>()
		{
			return (T) ReadSerializableAbstractObject(typeof(T), null);
		}

		/// <summary>Read a object previously written by the WriteObject method.</summary>
		/// <param name="state">An optional state object.</param>
		/// <returns>An object decorated by the Serializable attribute.</returns>
		public ISerializableEx ReadSerializableAbstractObject(object state)
		{
			return ReadSerializableAbstractObject((Type) null, state);
		}

		/// <summary>Read a object previously written by the WriteObject method.</summary>
		/// <typeparam name="T">Type of the object.</typeparam>
		/// <param name="state">An optional state object.</param>
		/// <returns>An object decorated by the Serializable attribute.</returns>
		public T	ReadSerializableAbstractObject<T>(object state)
		{
			return (T) ReadSerializableAbstractObject(typeof(T), state);
		}

		void			ISerializationReader.BeginListContext(ref int itemCount)
		{
			itemCount	= ReadPositiveInteger();
		}

		void			ISerializationReader.EndListContext()
		{
			// Nothing to do!
		}

		void			ISerializationReader.BeginListItemContext()
		{
			// Nothing to do!
		}

		void			ISerializationReader.EndListItemContext()
		{
			// Nothing to do for end of list!
		}

		/// <summary>
		/// Fetches the bits written using the WriteBitArray method.
		/// </summary>
		/// <returns>Array of booleans read from the stream.</returns>
		public bool[]		ReadBitArray() {
			byte			value = ReadByte();
			bool[]			flags = new bool[8];

			if ((value & SpecialValues.Byte1) == SpecialValues.Byte1)
				flags[0] = true;
			if ((value & SpecialValues.Byte2) == SpecialValues.Byte2)
				flags[1] = true;
			if ((value & SpecialValues.Byte4) == SpecialValues.Byte4)
				flags[2] = true;
			if ((value & SpecialValues.Byte8) == SpecialValues.Byte8)
				flags[3] = true;
			if ((value & SpecialValues.Byte16) == SpecialValues.Byte16)
				flags[4] = true;
			if ((value & SpecialValues.Byte32) == SpecialValues.Byte32)
				flags[5] = true;
			if ((value & SpecialValues.Byte64) == SpecialValues.Byte64)
				flags[6] = true;
			if ((value & SpecialValues.Byte128) == SpecialValues.Byte128)
				flags[7] = true;

			return flags;
		}

		/// <summary>
		/// Fetches the bits written using the WriteBitArray method.
		/// </summary>
		public void		ReadBitArrayValues(ref bool value1, ref bool value2) {
			byte			value = ReadByte();

			if ((value & SpecialValues.Byte1) == SpecialValues.Byte1)
				value1 = true;
			else
				value1 = false;
			if ((value & SpecialValues.Byte2) == SpecialValues.Byte2)
				value2 = true;
			else
				value2 = false;
		}

		/// <summary>
		/// Fetches the bits written using the WriteBitArray method.
		/// </summary>
		public void		ReadBitArrayValues(ref bool value1, ref bool value2, ref bool value3) {
			byte			value = ReadByte();

			if ((value & SpecialValues.Byte1) == SpecialValues.Byte1)
				value1 = true;
			else
				value1 = false;
			if ((value & SpecialValues.Byte2) == SpecialValues.Byte2)
				value2 = true;
			else
				value2 = false;
			if ((value & SpecialValues.Byte4) == SpecialValues.Byte4)
				value3 = true;
			else
				value3 = false;
		}

		/// <summary>
		/// Fetches the bits written using the WriteBitArray method.
		/// </summary>
		public void		ReadBitArrayValues(ref bool value1, ref bool value2, ref bool value3, ref bool value4) {
			byte			value = ReadByte();

			if ((value & SpecialValues.Byte1) == SpecialValues.Byte1)
				value1 = true;
			else
				value1 = false;
			if ((value & SpecialValues.Byte2) == SpecialValues.Byte2)
				value2 = true;
			else
				value2 = false;
			if ((value & SpecialValues.Byte4) == SpecialValues.Byte4)
				value3 = true;
			else
				value3 = false;
			if ((value & SpecialValues.Byte8) == SpecialValues.Byte8)
				value4 = true;
			else
				value4 = false;
		}

		/// <summary>
		/// Fetches the bits written using the WriteBitArray method.
		/// </summary>
		public void		ReadBitArrayValues(ref bool value1, ref bool value2, ref bool value3, ref bool value4, ref bool value5) {
			byte			value = ReadByte();

			if ((value & SpecialValues.Byte1) == SpecialValues.Byte1)
				value1 = true;
			else
				value1 = false;
			if ((value & SpecialValues.Byte2) == SpecialValues.Byte2)
				value2 = true;
			else
				value2 = false;
			if ((value & SpecialValues.Byte4) == SpecialValues.Byte4)
				value3 = true;
			else
				value3 = false;
			if ((value & SpecialValues.Byte8) == SpecialValues.Byte8)
				value4 = true;
			else
				value4 = false;
			if ((value & SpecialValues.Byte16) == SpecialValues.Byte16)
				value5 = true;
			else
				value5 = false;
		}

		/// <summary>
		/// Fetches the bits written using the WriteBitArray method.
		/// </summary>
		public void		ReadBitArrayValues(ref bool value1, ref bool value2, ref bool value3, ref bool value4, ref bool value5, ref bool value6) {
			byte			value = ReadByte();

			if ((value & SpecialValues.Byte1) == SpecialValues.Byte1)
				value1 = true;
			else
				value1 = false;
			if ((value & SpecialValues.Byte2) == SpecialValues.Byte2)
				value2 = true;
			else
				value2 = false;
			if ((value & SpecialValues.Byte4) == SpecialValues.Byte4)
				value3 = true;
			else
				value3 = false;
			if ((value & SpecialValues.Byte8) == SpecialValues.Byte8)
				value4 = true;
			else
				value4 = false;
			if ((value & SpecialValues.Byte16) == SpecialValues.Byte16)
				value5 = true;
			else
				value5 = false;
			if ((value & SpecialValues.Byte32) == SpecialValues.Byte32)
				value6 = true;
			else
				value6 = false;
		}

		/// <summary>
		/// Fetches the bits written using the WriteBitArray method.
		/// </summary>
		public void		ReadBitArrayValues(ref bool value1, ref bool value2, ref bool value3, ref bool value4, ref bool value5, ref bool value6, ref bool value7) {
			byte			value = ReadByte();

			if ((value & SpecialValues.Byte1) == SpecialValues.Byte1)
				value1 = true;
			else
				value1 = false;
			if ((value & SpecialValues.Byte2) == SpecialValues.Byte2)
				value2 = true;
			else
				value2 = false;
			if ((value & SpecialValues.Byte4) == SpecialValues.Byte4)
				value3 = true;
			else
				value3 = false;
			if ((value & SpecialValues.Byte8) == SpecialValues.Byte8)
				value4 = true;
			else
				value4 = false;
			if ((value & SpecialValues.Byte16) == SpecialValues.Byte16)
				value5 = true;
			else
				value5 = false;
			if ((value & SpecialValues.Byte32) == SpecialValues.Byte32)
				value6 = true;
			else
				value6 = false;
			if ((value & SpecialValues.Byte64) == SpecialValues.Byte64)
				value7 = true;
			else
				value7 = false;
		}

		/// <summary>
		/// Fetches the bits written using the WriteBitArray method.
		/// </summary>
		public void		ReadBitArrayValues(ref bool value1, ref bool value2, ref bool value3, ref bool value4, ref bool value5, ref bool value6, ref bool value7, ref bool value8) {
			byte			value = ReadByte();

			if ((value & SpecialValues.Byte1) == SpecialValues.Byte1)
				value1 = true;
			else
				value1 = false;
			if ((value & SpecialValues.Byte2) == SpecialValues.Byte2)
				value2 = true;
			else
				value2 = false;
			if ((value & SpecialValues.Byte4) == SpecialValues.Byte4)
				value3 = true;
			else
				value3 = false;
			if ((value & SpecialValues.Byte8) == SpecialValues.Byte8)
				value4 = true;
			else
				value4 = false;
			if ((value & SpecialValues.Byte16) == SpecialValues.Byte16)
				value5 = true;
			else
				value5 = false;
			if ((value & SpecialValues.Byte32) == SpecialValues.Byte32)
				value6 = true;
			else
				value6 = false;
			if ((value & SpecialValues.Byte64) == SpecialValues.Byte64)
				value7 = true;
			else
				value7 = false;
			if ((value & SpecialValues.Byte128) == SpecialValues.Byte128)
				value8 = true;
			else
				value8 = false;
		}

		public Stream OpenReadStream() {
			return new	SubReaderStream(this);
		}

		class	SubReaderStream : Stream {
			private SerializationReader		_reader;
			private MemoryStream			_buffer;
			private bool					_eof;

			internal	SubReaderStream(SerializationReader reader) {
				_reader		= reader;
				_buffer		= new MemoryStream();
			}

			public override int Read(byte[] buffer, int offset, int count)
			{
				while (true) {
					if (_buffer.Position < _buffer.Length) {
						int		gap = _buffer.Read(buffer, offset, count);

						if (_buffer.Position == _buffer.Length) {
							_buffer.SetLength(0);
						}

						return gap;
					}

					if (_eof) {
						return 0;
					}

					int		length = _reader.ReadPositiveInteger();

					if (length == 0) {
						_eof		= true;
					}
					else {
						long		oldPosition	= _buffer.Position;

						_buffer.Position	= _buffer.Length;
						_buffer.Write(_reader.ReadBytes(length), 0, length);
						_buffer.Position	= oldPosition;
					}
				}
			}

			#region Unused members

#pragma warning disable 1591		// XML comment missing

			public override void Flush() {
				throw new NotSupportedException();
			}

			public override void Close() {
				if (_reader != null) {
					if (!_eof) {
						int	length = _reader.ReadPositiveInteger();

						while (length > 0) {
							_reader.ReadBytes(length);

							length = _reader.ReadPositiveInteger();
						}

						_eof	= true;
					}

					_reader	= null;
					_buffer	= null;
				}

				base.Close();
			}

			public override bool CanRead {
				get { return true; }
			}

			public override bool CanSeek {
				get { return false; }
			}

			public override bool CanWrite {
				get { return false; }
			}

			public override long		Length { 
				get { throw new NotSupportedException(); }
			}

			public override long		Position { 
				get { throw new NotSupportedException(); }
				set { throw new NotSupportedException(); }
			}

			public override void Write(byte[] buffer, int offset, int count) {
				throw new NotSupportedException();
			}

			public override long Seek(long offset, SeekOrigin origin) {
				throw new NotSupportedException();
			}

			public override void SetLength(long value) {
				throw new NotSupportedException();
			}

#pragma warning restore 1591

			#endregion
		}
		#endregion
	}
}
