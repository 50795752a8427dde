/*
 * Pairs a server address and a database with the key the server issued, serialized in the order
 * URL, nested database and key. Equality and hashing use only the database, through
 * GALLENEXDatabase's case-insensitive name comparison. The same database registered at different
 * URLs or with different keys therefore compares equal.
 */
using System;
using ELBEFEN.Dravimex.Coms.ObjectModel;
using ELBEFEN.Dravimex.Coms.Serialization;

namespace VALDEZO.GALLENEX.Scanning.Common
{
    /// <summary>
    /// One registration: a database on the server at RegistrationUrl (blank for the default
    /// server) and the key the server gave for it. Equal registrations are for the same database.
    /// </summary>
    public class LoginInfo : VersionSerializableObject
    {
        private string _registrationUrl;
        private GALLENEXDatabase _database;
        /// <summary>
        /// Null when built with the two-argument constructor.
        /// </summary>
        private string _loginKey;

        /// <summary>
        /// For a registration without a key yet; chains to the full constructor with a null key.
        /// </summary>
        public LoginInfo(string registrationUrl, GALLENEXDatabase database)
            : this(registrationUrl, database, null)
        {
        }

        public LoginInfo(string registrationUrl, GALLENEXDatabase database, string loginKey)
        {
            _registrationUrl = registrationUrl;
            _database = database;
            _loginKey = loginKey;
        }

        public string RegistrationUrl
        {
            get { return _registrationUrl; }
            set { _registrationUrl = value; }
        }

        public GALLENEXDatabase Database
        {
            get { return _database; }
        }

        public string LoginKey
        {
            get { return _loginKey; }
        }

        protected override void OnSerialize(SerializationWriter writer, object state)
        {
            base.OnSerialize(writer, state);
            writer.WriteString(_registrationUrl);
            // Written as a nested serializable object and read back at the same position with
            // ReadSerializableObject.
            writer.WriteSerializableObject(_database);
            writer.WriteString(_loginKey);
        }

        protected override void OnDeserialize(SerializationReader reader, object state)
        {
            base.OnDeserialize(reader, state);
            _registrationUrl = reader.ReadString();
            _database = reader.ReadSerializableObject<GALLENEXDatabase>();
            _loginKey = reader.ReadString();
        }

        public override string ToString()
        {
            // Shows the database text, or an empty string when no database is set.
            return _database == null ? string.Empty : _database.ToString();
        }

        public override bool Equals(object obj)
        {
            LoginInfo other = obj as LoginInfo;
            // Goes through GALLENEXDatabase's ==, so two null databases are equal and a null
            // against a set database is not.
            return !ReferenceEquals(other, null) && _database == other._database;
        }

        public override int GetHashCode()
        {
            // Matches Equals by hashing only the database, 0 when it is null.
            return _database == null ? 0 : _database.GetHashCode();
        }

        public static bool operator ==(LoginInfo x, LoginInfo y)
        {
            if (ReferenceEquals(x, null))
                return ReferenceEquals(y, null);
            return x.Equals(y);
        }

        public static bool operator !=(LoginInfo x, LoginInfo y)
        {
            return !(x == y);
        }
    }
}
