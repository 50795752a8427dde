/*
 * Adapts one ConfigProperty to a PropertyDescriptor. Its name is the config key's Key. Reads,
 * writes and resets are forwarded to the property's designer methods, and the component argument
 * is ignored throughout. Display name, type, category, description and editor all come from the
 * wrapped property.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Collections;
using ELBEFEN.Dravimex.Config;
using System.Drawing.Design;

namespace ELBEFEN.Dravimex.Config.ComponentModel {
public class ConfigPropertyDescriptor : PropertyDescriptor {
	private readonly ConfigProperty _property;

	public ConfigPropertyDescriptor(ConfigProperty property)
		: base(property.ConfigKey.Key, null) {
		_property = property;
	}

	public ConfigProperty ConfigProperty {
		get { return _property; }
	}

	public override string DisplayName {
		get {
			// A leading asterisk marks required settings; for example, a required "Timeout" is
			// shown as "*Timeout".
			if (_property.Required) return "*" + _property.PropertyName;
			return _property.PropertyName;
		}
	}

	public override object GetValue(object component) {
		return _property.GetDesignerValue();
	}

	public override void SetValue(object component, object value) {
		_property.SetDesignerValue(value);
	}

	public override Type PropertyType {
		get { return _property.DesignerPropertyType; }
	}

	public override void ResetValue(object component) {
		_property.ResetDesignerValue();
	}

	/// <summary>
	/// Reset is offered, and the value is treated as worth serializing, only while the property
	/// holds an explicit text value; a value coming from a default does not count.
	/// </summary>
	public override bool CanResetValue(object component) {
		return _property.IsValueSet;
	}

	public override bool ShouldSerializeValue(object component) {
		return _property.IsValueSet;
	}

	/// <summary>
	/// Reports the runtime type of the wrapped property, not the ConfigModule that owns it.
	/// </summary>
	public override Type ComponentType {
		get { return _property.GetType(); }
	}

	protected override void FillAttributes(IList attributeList) {
		base.FillAttributes(attributeList);
		// Editor
		if (_property.DesignerUITypeEditor != null) {
			// Publishes the property's editor type as an EditorAttribute so that attribute-based
			// lookups find it too.
			attributeList.Add(new EditorAttribute(_property.DesignerUITypeEditor, typeof(UITypeEditor)));
		}
	}

	public override object GetEditor(Type editorBaseType) {
		// For UITypeEditor requests, an editor instance supplied by the property wins; if it
		// returns null, the base attribute-driven lookup runs.
		if (typeof(UITypeEditor).IsAssignableFrom(editorBaseType)) {
			object editor = _property.GetDesignerEditor();
			if (editor != null) return editor;
		}
		return base.GetEditor(editorBaseType);
	}

	public override bool IsReadOnly {
		get { return false; }
	}

	public override string Category {
		get { return _property.Category; }
	}

	public override string Description {
		get { return _property.DesignerDescription; }
	}
}

} // namespace ELBEFEN.Dravimex.Config.ComponentModel
