namespace ELBEFEN.Dravimex.Coms.ObjectModel.RealTimeSync {
	using Serialization;

	/// <summary>
	/// Base of every message a host sends to its clients. The host writes SerializationID first,
	/// and the client picks the transaction class by it before reading the rest.
	/// </summary>
	public abstract class Transaction {
		/// <summary>The byte that names this transaction on the wire; by default its type.</summary>
		public virtual byte SerializationID {
			get {
				return (byte) TransactionType;
			}
		}

		internal abstract TransactionTypes TransactionType {get;}

		protected abstract void OnSerialize(RealTimeHost host, SerializationWriter writer);
		protected abstract void OnDeserialize(RealTimeClient client, SerializationReader reader);

		internal void Serialize(RealTimeHost host, SerializationWriter writer) {
			OnSerialize(host, writer);
		}
		internal void Deserialize(RealTimeClient client, SerializationReader reader) {
			OnDeserialize(client, reader);
		}
	}
}
