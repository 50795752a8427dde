using System;
using System.Reflection;

namespace ELBEFEN.Dravimex.Coms.ObjectModel
{
    /// <summary>
    /// The object version from which VersionSerializableObject writes and reads a field. A field
    /// without the attribute counts as version 0; a negative version is never serialized.
    /// </summary>
    [AttributeUsage(AttributeTargets.Field, AllowMultiple = false)]
    public sealed class MemberSerializationAttribute : Attribute
    {
        private readonly int _version;

        public MemberSerializationAttribute(int version)
        {
            _version = version;
        }

        public int Version
        {
            get { return _version; }
        }

        public static int GetVersion(FieldInfo fieldInfo)
        {
            MemberSerializationAttribute attribute = (MemberSerializationAttribute)
                Attribute.GetCustomAttribute(fieldInfo, typeof(MemberSerializationAttribute));
            return attribute == null ? 0 : attribute.Version;
        }
    }
}
