' 003 lists the settings only of assemblies that carry its mark: here the host service's support mail.
<Assembly: ELBEFEN.Dravimex.Config.ConfigurationAssembly()>
