/*
 * Abstract base for changes to an existing object. Its own payload is only the object's ID, which
 * the client resolves to an already known object. Subclasses add their data after the ID by
 * calling the base serialize and deserialize methods first.
 */
namespace ELBEFEN.Dravimex.Coms.ObjectModel.RealTimeSync {
	using Serialization;

	internal abstract class ObjectChangeTransaction: Transaction {
		public RealTimeObject Object;

		/// <summary>Initializes a new instance of the <see cref="ObjectChangeTransaction" /> class.</summary>
		public ObjectChangeTransaction() {
			return;
		}
		public ObjectChangeTransaction(RealTimeObject rtObj): this() {
			Object = rtObj;
		}

		// ITransaction Members
		public override byte SerializationID {
			get {
				// The subtype becomes the serialization ID, which tells subclasses apart under the
				// single ObjectChanges transaction type.
				return (byte) ObjectChangeType;
			}
		}

		internal override TransactionTypes TransactionType {
			get {
				return TransactionTypes.ObjectChanges;
			}
		}

		internal abstract ObjectChangeTransactionTypes ObjectChangeType {get;}

		// IStreamed Members
		protected override void OnSerialize(RealTimeHost host, SerializationWriter writer) {
			writer.WritePositiveInteger(Object.ID);
		}
		protected override void OnDeserialize(RealTimeClient client, SerializationReader reader) {
			Object = client.InternalGetObject(reader.ReadPositiveInteger());
		}

		protected internal virtual void ProcessObjectChanges() {
			// Subclasses override this to apply their change first, then call the base so the
			// object's change notification comes last.
			Object.ObjectChanged();
		}
	}
}
