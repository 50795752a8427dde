using System;
using System.Reflection;

namespace ELBEFEN.Dravimex.Config
{
    /// <summary>
    /// Specifies a configuration setting with category and key.
    /// </summary>
    /// <remarks>
    /// Since all configuration settings are stored as key (or key namespaces) and value in an
    /// XML file, there needs to be a way to uniquely specify a setting. This key handles that
    /// task and can be constructed from either a string, a category and key pair, or from some
    /// custom set of inputs.
    /// </remarks>
    public struct ConfigKey : IEquatable<ConfigKey>
    {
        string _category;
        string _key;

        public static bool operator ==(ConfigKey key1, ConfigKey key2)
        {
            return string.Equals(key1.ToString(), key2.ToString(), StringComparison.OrdinalIgnoreCase);
        }

        public static bool operator !=(ConfigKey key1, ConfigKey key2)
        {
            return !string.Equals(key1.ToString(), key2.ToString(), StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Builds from a combined key.
        /// </summary>
        public ConfigKey(string key)
        {
            _key = key;
            _category = null;
        }

        public ConfigKey(string category, string key)
        {
            _category = category;
            _key = key;
        }

        /// <summary>
        /// ExplicitConfigKey takes precedence and drops the category; otherwise the attribute's
        /// property name, or else the field name, is used, with the attribute category or else
        /// defaultCategory.
        /// </summary>
        internal ConfigKey(string defaultCategory, ConfigPropertyAttribute attrib, FieldInfo field)
        {
            if (string.IsNullOrEmpty(attrib.ExplicitConfigKey))
            {
                if (string.IsNullOrEmpty(attrib.PropertyName))
                {
                    if (field == null)
                        throw new InvalidOperationException("The configuration key must be specified on the attribute if the attribute is not placed on a field.");

                    _key = field.Name;
                }
                else
                {
                    _key = attrib.PropertyName;
                }

                if (string.IsNullOrEmpty(attrib.Category))
                {
                    _category = defaultCategory;
                }
                else
                {
                    _category = attrib.Category;
                }
            }
            else
            {
                _key = attrib.ExplicitConfigKey;
                _category = string.Empty;
            }
        }

        public string Category
        {
            get
            {
                return _category;
            }
        }

        public string Key
        {
            get
            {
                return _key;
            }
        }

        public override string ToString()
        {
            // A null or empty category gives the bare key, so ConfigKey("x") and ConfigKey("",
            // "x") are equal.
            if (string.IsNullOrEmpty(_category))
                return this._key;

            return this._category + "." + this._key;
        }

        public override bool Equals(object obj)
        {
            // Just wrap by comparing the output of ToString.
            if (obj is ConfigKey)
                return string.Equals(((ConfigKey)obj).ToString(), this.ToString(), StringComparison.OrdinalIgnoreCase);

            if (obj is string)
                return string.Equals((string)obj, this.ToString(), StringComparison.OrdinalIgnoreCase);

            return false;
        }

        public override int GetHashCode()
        {
            // Lower-cased to stay consistent with the case-insensitive Equals; both use the same
            // combined string.
            return ToString().ToLower().GetHashCode();
        }
        #region IEquatable<ConfigKey> Members

        bool IEquatable<ConfigKey>.Equals(ConfigKey other)
        {
            return this == other;
        }
        #endregion
    }
}
