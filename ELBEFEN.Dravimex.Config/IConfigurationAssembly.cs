using System;

namespace ELBEFEN.Dravimex.Config
{
    /// <summary>
    /// Marks an assembly whose config objects ConfigManager resolves.
    /// </summary>
    public interface IConfigurationAssembly
    {
    }
}
