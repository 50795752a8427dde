/*
 * Defines what a certificate vouches for, and when a set of held subjects satisfies a requested
 * set. CertificateSubjectCollection.Covers asks, for each requested subject, whether any held
 * subject covers it. Each concrete subject covers only its own kind with a matching name, and
 * KeySigningSubject also compares keys. Each subject has two separate encodings. OnSerialize and
 * OnDeserialize carry it over the wire, reached only through the explicit ISerializableEx members.
 * WriteCertSigningData writes a kind tag and the values into the bytes that get signed.
 */
using System;
using System.Collections.Generic;
using ELBEFEN.Dravimex.Coms.Serialization;

namespace ELBEFEN.Dravimex.Coms.PKI
{
    /// <summary>
    /// What a certificate vouches for. It is serialized as an abstract object, and its signing
    /// data goes into the certificate's signature.
    /// </summary>
    public abstract class CertificateSubject : ISerializableEx
    {
        /// <summary>
        /// An override must handle a subject of any kind; both overrides shown return false when
        /// the kind differs.
        /// </summary>
        public abstract bool Covers(CertificateSubject subject);

        /// <summary>
        /// Each override writes a distinct tag before its values, so a host subject and a
        /// key-signing subject with the same name still produce different signing bytes.
        /// </summary>
        internal abstract void WriteCertSigningData(System.IO.BinaryWriter writer);

        protected abstract void OnSerialize(SerializationWriter writer, object state);

        protected abstract void OnDeserialize(SerializationReader reader, object state);

        /// <summary>
        /// Because these members are explicit, the serializer reaches them only through
        /// ISerializableEx; subclasses supply the body through OnSerialize and OnDeserialize.
        /// </summary>
        void ISerializableEx.Serialize(SerializationWriter writer, object state)
        {
            OnSerialize(writer, state);
        }

        void ISerializableEx.Deserialize(SerializationReader reader, object state)
        {
            OnDeserialize(reader, state);
        }
    }

    public class CertificateSubjectCollection : List<CertificateSubject>
    {
        public CertificateSubjectCollection()
        {
        }

        public CertificateSubjectCollection(int capacity)
            : base(capacity)
        {
        }

        /// <summary>
        /// True when every subject of the other collection is covered by one of these.
        /// </summary>
        public bool Covers(CertificateSubjectCollection subjects)
        {
            // A null collection requests nothing, so it counts as covered; an empty one does too,
            // because the loop never runs.
            if (subjects == null)
                return true;
            foreach (CertificateSubject subject in subjects)
            {
                // Example: held {Host "alpha"} covers requested {Host "ALPHA"}, but not {Host
                // "alpha", Host "beta"}, because no held subject matches "beta".
                if (!Exists(delegate(CertificateSubject s) { return s.Covers(subject); }))
                    return false;
            }
            return true;
        }
    }

    /// <summary>
    /// The certificate is valid for a host name (compared case-insensitively).
    /// </summary>
    public class HostSubject : CertificateSubject
    {
        private string _hostName;

        public HostSubject(string hostName)
        {
            _hostName = hostName;
        }

        public override bool Covers(CertificateSubject subject)
        {
            HostSubject other = subject as HostSubject;
            // With OrdinalIgnoreCase, a null name equals only another null name.
            return other != null && string.Equals(_hostName, other._hostName, StringComparison.OrdinalIgnoreCase);
        }

        internal override void WriteCertSigningData(System.IO.BinaryWriter writer)
        {
            writer.Write("Host");
            // Null is signed as an empty string, so a null host name and an empty one give the
            // same signing bytes.
            writer.Write(_hostName ?? string.Empty);
        }

        protected override void OnSerialize(SerializationWriter writer, object state)
        {
            writer.WriteString(_hostName);
        }

        protected override void OnDeserialize(SerializationReader reader, object state)
        {
            _hostName = reader.ReadString();
        }
    }

    /// <summary>
    /// The certificate's key may sign certificates for the named certificate authority. Only the
    /// authority's name and public key are kept.
    /// </summary>
    public class KeySigningSubject : CertificateSubject
    {
        private string _authorityName;
        private PublicKey _authorityKey;

        public KeySigningSubject(CertificateAuthority authority)
        {
            _authorityName = authority.Name;
            _authorityKey = authority.PublicKey;
        }

        public override bool Covers(CertificateSubject subject)
        {
            KeySigningSubject other = subject as KeySigningSubject;
            return other != null &&
                string.Equals(_authorityName, other._authorityName, StringComparison.OrdinalIgnoreCase) &&
                _authorityKey == other._authorityKey;
        }

        internal override void WriteCertSigningData(System.IO.BinaryWriter writer)
        {
            writer.Write("KeySigning");
            writer.Write(_authorityName ?? string.Empty);
            // Without a key, only the tag and the authority name are signed.
            if (_authorityKey != null)
                _authorityKey.WriteCertSigningData(writer);
        }

        protected override void OnSerialize(SerializationWriter writer, object state)
        {
            writer.WriteString(_authorityName);
            // The key is written as an abstract object, so its concrete type goes with it and the
            // reader can recreate the right key class.
            writer.WriteSerializableAbstractObject(_authorityKey);
        }

        protected override void OnDeserialize(SerializationReader reader, object state)
        {
            _authorityName = reader.ReadString();
            _authorityKey = reader.ReadSerializableAbstractObject<PublicKey>();
        }
    }
}
