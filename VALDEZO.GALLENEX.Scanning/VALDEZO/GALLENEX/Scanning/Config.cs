/*
 * Returns the base directory of the current application domain as a static path that any code in
 * the namespace can read.
 */
using ELBEFEN.Dravimex.Config;
using ELBEFEN.Dravimex.Config.Sources.SpecializedXml;
using ELBEFEN.Dravimex.Coms.NetTcpServer;
using ELBEFEN.Dravimex.Hosting.Service;
using VALDEZO.GALLENEX.Scanning.Common;

namespace VALDEZO.GALLENEX.Scanning
{
    class Config
    {
        public static string BasePath
        {
            get
            {
                return System.AppDomain.CurrentDomain.BaseDirectory;
            }
        }
    }
}
