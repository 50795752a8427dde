// Namespaces that files of this program name in using lines and that hold nothing the program uses.
namespace ELBEFEN.Dravimex.Compression.Zip { }
namespace ELBEFEN.Dravimex.Core { }
namespace ELBEFEN.Dravimex.Core2.Data { }
namespace ELBEFEN.Dravimex.Coms.Communication { }
namespace ELBEFEN.Dravimex.Coms.NetTcpServer { }
namespace ELBEFEN.Dravimex.Config.ObjectModel { }
namespace ELBEFEN.Dravimex.Config.Sources.SpecializedXml { }
namespace VALDEZO.GALLENEX.Common { }
namespace VALDEZO.GALLENEX.Scanning.UI.Common { }
