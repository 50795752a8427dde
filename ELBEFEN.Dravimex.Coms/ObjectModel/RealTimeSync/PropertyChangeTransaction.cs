/*
 * Carries a new state for one property of an object. After the base object ID, the stream holds
 * the property ID and then the property's state. The client finds the object, then the property by
 * ID, and decodes the state with that property.
 */
namespace ELBEFEN.Dravimex.Coms.ObjectModel.RealTimeSync {
	using Serialization;

	internal class PropertyChangeTransaction: ObjectChangeTransaction {
		public RealTimeProperty.PropertyState PropertyState;

		/// <summary>Initializes a new instance of the <see cref="PropertyChangeTransaction" /> class.</summary>
		public PropertyChangeTransaction() {
			return;
		}
		/// <summary>
		/// The object is taken from the property state, so propertyState and its Property must be
		/// non-null.
		/// </summary>
		public PropertyChangeTransaction(RealTimeProperty.PropertyState propertyState): base(propertyState.Property.Object) {
			PropertyState = propertyState;
		}

		// ITransaction Members
		internal override ObjectChangeTransactionTypes ObjectChangeType {
			get {
				return ObjectChangeTransactionTypes.PropertyChange;
			}
		}

		public RealTimeProperty Property {
			get {
				return PropertyState.Property;
			}
		}

		// IStreamed Members
		protected override void OnSerialize(RealTimeHost host, SerializationWriter writer) {
			base.OnSerialize(host, writer);
			writer.WritePositiveInteger(Property.PropertyID);
			Property.SerializeState(writer, PropertyState);
		}
		protected override void OnDeserialize(RealTimeClient client, SerializationReader reader) {
			// Base deserialization must run first, because it sets Object, which is needed to look
			// up the property.
			base.OnDeserialize(client, reader);
			int propertyId = reader.ReadPositiveInteger();
			RealTimeProperty rtProp = Object.Properties[propertyId];
			PropertyState = rtProp.DeserializeState(reader);
		}

		protected internal override void ProcessObjectChanges() {
			// The state is applied before the base call raises the object-changed notification, so
			// listeners see the new value.
			Property.SetState(PropertyState);
			base.ProcessObjectChanges();
		}
	}
}
