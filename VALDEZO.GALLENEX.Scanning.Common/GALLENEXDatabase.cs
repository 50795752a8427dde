/*
 * Names a server database and gives it value equality on the name alone, ignoring case. The
 * description is only shown and serialized after the name, and it never affects Equals,
 * GetHashCode or ==.
 */
using System;
using ELBEFEN.Dravimex.Coms.ObjectModel;
using ELBEFEN.Dravimex.Coms.Serialization;

namespace VALDEZO.GALLENEX.Scanning.Common
{
    /// <summary>
    /// A database on a GALLENEX server that batches are scanned into. Two instances are the same
    /// database when their names match, ignoring case.
    /// </summary>
    public class GALLENEXDatabase : VersionSerializableObject
    {
        /// <summary>
        /// The identity used by Equals, GetHashCode and ==: "Main" and "MAIN" are equal even with
        /// different descriptions.
        /// </summary>
        private string _name;
        private string _description;

        public GALLENEXDatabase(string name, string description)
        {
            _name = name;
            _description = description;
        }

        public string Name
        {
            get { return _name; }
        }

        public string Description
        {
            get { return _description; }
        }

        protected override void OnSerialize(SerializationWriter writer, object state)
        {
            base.OnSerialize(writer, state);
            writer.WriteString(_name);
            writer.WriteString(_description);
        }

        protected override void OnDeserialize(SerializationReader reader, object state)
        {
            base.OnDeserialize(reader, state);
            _name = reader.ReadString();
            _description = reader.ReadString();
        }

        public override string ToString()
        {
            // With no description only the name is shown; name "Main" with description "Archive"
            // gives "Main - Archive".
            if (string.IsNullOrEmpty(_description))
                return _name;
            return string.Format("{0} - {1}", _name, _description);
        }

        public override bool Equals(object obj)
        {
            GALLENEXDatabase other = obj as GALLENEXDatabase;
            return !ReferenceEquals(other, null) && string.Equals(_name, other._name, StringComparison.OrdinalIgnoreCase);
        }

        public override int GetHashCode()
        {
            // Uses the same case-insensitive comparer as Equals so equal instances hash alike; a
            // null name hashes to 0.
            return _name == null ? 0 : StringComparer.OrdinalIgnoreCase.GetHashCode(_name);
        }

        public static bool operator ==(GALLENEXDatabase x, GALLENEXDatabase y)
        {
            // A null left side is handled here without calling Equals: null == null is true, and
            // null == instance is false.
            if (ReferenceEquals(x, null))
                return ReferenceEquals(y, null);
            return x.Equals(y);
        }

        public static bool operator !=(GALLENEXDatabase x, GALLENEXDatabase y)
        {
            return !(x == y);
        }
    }
}
