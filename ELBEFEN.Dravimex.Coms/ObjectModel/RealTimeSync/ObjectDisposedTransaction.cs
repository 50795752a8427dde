/*
 * Reports that an object was disposed, sending only its ID. The client looks the object up among
 * those it already knows instead of creating one.
 */
namespace ELBEFEN.Dravimex.Coms.ObjectModel.RealTimeSync {
	using Serialization;

	internal class ObjectDisposedTransaction: Transaction {
		public RealTimeObject Object;

		/// <summary>Initializes a new instance of the <see cref="ObjectDisposedTransaction" /> class.</summary>
		public ObjectDisposedTransaction() {
			return;
		}
		public ObjectDisposedTransaction(RealTimeObject rtObj): this() {
			Object = rtObj;
		}

		// ITransaction Members
		internal override TransactionTypes TransactionType {
			get {
				return TransactionTypes.ObjectDisposed;
			}
		}

		// IStreamed Members
		protected override void OnSerialize(RealTimeHost host, SerializationWriter writer) {
			writer.WritePositiveInteger(Object.ID);
		}
		protected override void OnDeserialize(RealTimeClient client, SerializationReader reader) {
			// The object is resolved from the client's existing objects, so it must have been
			// created there earlier.
			Object = client.InternalGetObject(reader.ReadPositiveInteger());
		}
	}
}
