/*
 * Names a configuration module on an assembly or class and gives it a sort order. Two shared
 * instances, "(General)" with sort order -10 and "(Other)" with int.MaxValue, are created in the
 * static constructor. A null or empty name always reads back as "(General)".
 */
using System;
using System.Reflection;

namespace ELBEFEN.Dravimex.Config {
[AttributeUsage(AttributeTargets.Assembly | AttributeTargets.Class, AllowMultiple=false, Inherited=true)]
public class ConfigModuleAttribute : Attribute, IConfigurationAssembly {
	internal const string DefaultModuleName = "(General)";
	internal const string OtherModuleName = "(Other)";

	internal static readonly ConfigModuleAttribute DefaultModuleAttribute;
	internal static readonly ConfigModuleAttribute OtherModuleAttribute;

	internal static string GetModuleName(Type type) {
		// FindModuleName is passed as the predicate and DefaultModuleName as the fallback used
		// when no attribute yields a name.
		return ConfigManager.GetAttributeValue<ConfigModuleAttribute, string>(
			type,
			new AttribPredicate<ConfigModuleAttribute, string>(FindModuleName),
			DefaultModuleName);
	}

	private static bool FindModuleName(ConfigModuleAttribute attrib, out string value) {
		value = attrib.ModuleName;
		// Accepts an attribute only when its name is non-empty. Because ModuleName maps empty
		// names to "(General)", this check holds for any attribute reached through ModuleName.
		return !string.IsNullOrEmpty(value);
	}

	static ConfigModuleAttribute() {
		DefaultModuleAttribute = new ConfigModuleAttribute(ConfigModuleAttribute.DefaultModuleName);
        DefaultModuleAttribute.SortOrder = -10;
		OtherModuleAttribute = new ConfigModuleAttribute(ConfigModuleAttribute.OtherModuleName);
        OtherModuleAttribute.SortOrder = int.MaxValue;
	}

	private string _moduleName;
	private int _sortOrder;

	public ConfigModuleAttribute(string moduleName)
		: base() {
		_moduleName = moduleName;
	}

	public string ModuleName {
		get { return InternalModuleName; }
	}
	internal string InternalModuleName {
		get {
			// Because of this mapping, ModuleName never returns null or empty, even when the name
			// was set to null.
			if (string.IsNullOrEmpty(_moduleName)) return DefaultModuleName;
			return _moduleName;
		}
		set {
			_moduleName = value;
		}
	}

	public int SortOrder {
		get { return _sortOrder; }
		set { _sortOrder = value; }
	}
}

} // namespace ELBEFEN.Dravimex.Config
