// 003 lists the settings only of assemblies that carry its mark: here the program's logging settings.
[assembly: ELBEFEN.Dravimex.Config.ConfigurationAssembly]
