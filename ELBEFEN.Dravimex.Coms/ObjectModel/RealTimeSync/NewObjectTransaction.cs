/*
 * Carries one newly created object: its ID, its instantiation info and its full state, written in
 * that order. The client creates the object from the instantiation info and binds it to the client
 * under the sent ID before reading its state.
 */
namespace ELBEFEN.Dravimex.Coms.ObjectModel.RealTimeSync {
	using Serialization;

	internal class NewObjectTransaction: Transaction {
		public RealTimeObject.ObjectState ObjectState;

		/// <summary>Initializes a new instance of the <see cref="NewObjectTransaction" /> class.</summary>
		public NewObjectTransaction() {
			return;
		}
		public NewObjectTransaction(RealTimeObject.ObjectState objectState): this() {
			ObjectState = objectState;
		}

		// ITransaction Members
		internal override TransactionTypes TransactionType {
			get {
				return TransactionTypes.NewObject;
			}
		}

		public RealTimeObject Object {
			get {
				return ObjectState.Object;
			}
		}

		// IStreamed Members
		protected override void OnSerialize(RealTimeHost host, SerializationWriter writer) {
			writer.WritePositiveInteger(Object.ID);
			host.SerializeObjectInstantiationInfo(writer, Object);
			Object.SerializeState(writer, ObjectState);
		}
		protected override void OnDeserialize(RealTimeClient client, SerializationReader reader) {
			int rtObjId = reader.ReadPositiveInteger();
			RealTimeObject rtObj = client.DeserializeObjectInstantiationInfo(reader);
			// Binding comes before DeserializeState, so the object already has its client and ID
			// when its state is decoded.
			rtObj.SetRealTimeClient(client, rtObjId);
			ObjectState = rtObj.DeserializeState(reader);
		}
	}
}
