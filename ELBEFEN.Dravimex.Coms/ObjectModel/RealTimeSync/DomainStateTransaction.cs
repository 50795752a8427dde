/*
 * Carries a snapshot of every object in a domain. The writer sends the object count, then each
 * object's ID and instantiation info, then every state in a second pass. Because of that order,
 * the reader can create and bind all objects before it decodes any state. Deserialization rebuilds
 * the objects keyed by ID, fills a new DomainState and then drops objects that are already
 * disposed.
 */
namespace ELBEFEN.Dravimex.Coms.ObjectModel.RealTimeSync {
	using System;
	using Serialization;
	using System.Collections.Generic;

	internal class DomainStateTransaction: Transaction {
		public RealTimeDomain.DomainState DomainState;

		internal SortedList<int, RealTimeObject> DeserializedObjects;

		/// <summary>Initializes a new instance of the <see cref="DomainStateTransaction" /> class.</summary>
		public DomainStateTransaction() {
			return;
		}
		public DomainStateTransaction(RealTimeDomain.DomainState domainState): this() {
			DomainState = domainState;
		}

		// ITransaction Members
		internal override TransactionTypes TransactionType {
			get {
				return TransactionTypes.DomainState;
			}
		}

		// IStreamed Members
		protected override void OnSerialize(RealTimeHost host, SerializationWriter writer) {
			writer.WritePositiveInteger(DomainState.ObjectStates.Length);
			foreach (RealTimeObject.ObjectState os in DomainState.ObjectStates) {
				writer.WritePositiveInteger(os.Object.ID);
				host.SerializeObjectInstantiationInfo(writer, os.Object);
			}
			foreach (RealTimeObject.ObjectState os in DomainState.ObjectStates) {
				os.Object.SerializeState(writer, os);
			}
		}
		protected override void OnDeserialize(RealTimeClient client, SerializationReader reader) {
			RealTimeObject rtObj = null;
			int rtObjId = 0;
			// The count read here drives both loops below. If it is zero, the result is an empty
			// list and an empty DomainState.
			int objectCount = reader.ReadPositiveInteger();
			DeserializedObjects = new SortedList<int, RealTimeObject>();
			for (int i=0; i<objectCount; i++) {
				rtObjId = reader.ReadPositiveInteger();
				rtObj = client.DeserializeObjectInstantiationInfo(reader);
				rtObj.SetRealTimeClient(client, rtObjId);
				// SortedList.Add throws on a duplicate ID, so each ID in the stream must be
				// unique.
				DeserializedObjects.Add(rtObjId, rtObj);
			}
			DomainState = new RealTimeDomain.DomainState(DeserializedObjects.Count);
			// States are read in ascending-ID order. This matches the writer when the host's
			// DomainState was built from the domain's SortedList, which also yields objects in
			// ascending ID order.
			for (int i=0; i<objectCount; i++) {
				rtObj = DeserializedObjects.Values[i];
				DomainState.ObjectStates[i] = rtObj.DeserializeState(reader);
			}
			// Remove real-time objects that were disposed shortly after their creation and thus were disposed before coming into existence on the client side 
			for (int i=0; i<DeserializedObjects.Count; ) {
				if (DeserializedObjects.Values[i].IsDisposed) {
					DeserializedObjects.RemoveAt(i);
				}
				else {
					i++;
				}
			}
		}
	}
}
