/*
 * Groups a module attribute with its configuration properties and presents them to property-grid
 * style consumers through ICustomTypeDescriptor. The constructor snapshots the incoming sequence
 * into an array. Property descriptors are built lazily on first request, one per ConfigProperty
 * through its CreatePropertyDescriptor, and then cached. Both GetProperties overloads return that
 * same cached collection. The class and component names are the module name, and every property
 * reports this module as its owner.
 */
using System;
using System.Collections.Generic;
using ELBEFEN.Dravimex.Config;
using System.ComponentModel;

namespace ELBEFEN.Dravimex.Config.ComponentModel {
public class ConfigModule : ICustomTypeDescriptor {
	public readonly ConfigModuleAttribute ModuleAttribute;
	public readonly ConfigProperty[] Properties;
	private PropertyDescriptorCollection _propDescriptors;

	internal ConfigModule(ConfigModuleAttribute moduleAttribute, IEnumerable<ConfigProperty> properties) {
		ModuleAttribute = moduleAttribute;
		// Copying into a new list and then an array means later changes to the caller's sequence
		// do not reach Properties.
		List<ConfigProperty> props = new List<ConfigProperty>(properties);
		Properties = props.ToArray();
	}

	public string Name {
		get { return ModuleAttribute.ModuleName; }
	}

	private PropertyDescriptorCollection PropDescriptors {
		get {
			// The collection is built only once, so the descriptors created on first access are
			// reused for the lifetime of this module.
			if (_propDescriptors == null) {
				ConfigPropertyDescriptor[] descriptors = new ConfigPropertyDescriptor[this.Properties.Length];
				for (int i = 0; i < this.Properties.Length; i++) {
					descriptors[i] = this.Properties[i].CreatePropertyDescriptor();
				}
				_propDescriptors = new PropertyDescriptorCollection(descriptors);
			}
			return _propDescriptors;
		}
	}

	AttributeCollection ICustomTypeDescriptor.GetAttributes() {
		return null;
	}

	string ICustomTypeDescriptor.GetClassName() {
		return this.Name;
	}

	string ICustomTypeDescriptor.GetComponentName() {
		return this.Name;
	}

	TypeConverter ICustomTypeDescriptor.GetConverter() {
		return null;
	}

	EventDescriptor ICustomTypeDescriptor.GetDefaultEvent() {
		return null;
	}

	PropertyDescriptor ICustomTypeDescriptor.GetDefaultProperty() {
		return null;
	}

	object ICustomTypeDescriptor.GetEditor(Type editorBaseType) {
		return null;
	}

	EventDescriptorCollection ICustomTypeDescriptor.GetEvents(Attribute[] attributes) {
		return null;
	}

	EventDescriptorCollection ICustomTypeDescriptor.GetEvents() {
		return null;
	}

	/// <summary>
	/// The attribute filter is ignored, so callers always get the full, unfiltered set.
	/// </summary>
	PropertyDescriptorCollection ICustomTypeDescriptor.GetProperties(Attribute[] attributes) {
		return this.PropDescriptors;
	}

	PropertyDescriptorCollection ICustomTypeDescriptor.GetProperties() {
		return this.PropDescriptors;
	}

	object ICustomTypeDescriptor.GetPropertyOwner(PropertyDescriptor pd) {
		return this;
	}
}

} // namespace ELBEFEN.Dravimex.Config.ComponentModel
