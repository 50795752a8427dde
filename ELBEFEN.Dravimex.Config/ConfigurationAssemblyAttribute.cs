/*
 * A marker attribute for assemblies that carries no data beyond implementing
 * IConfigurationAssembly.
 */
using System;
using System.Reflection;

namespace ELBEFEN.Dravimex.Config {
[AttributeUsage(AttributeTargets.Assembly)]
public class ConfigurationAssemblyAttribute : Attribute, IConfigurationAssembly {

	public ConfigurationAssemblyAttribute()
		: base() {
	}
}

} // namespace ELBEFEN.Dravimex.Config
