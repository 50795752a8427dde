/*
 * Flags for which registries may serve a remote call besides the connection's own. Zero adds none,
 * and AllowAny sets both bits, giving the value 3.
 */
using System;
using ELBEFEN.Dravimex.Coms.Transmission;
using System.Security.Cryptography.X509Certificates;

namespace ELBEFEN.Dravimex.Coms.ProxyServices 
{
    [Flags]
    public enum ServiceRegistrySelectionModes
    {
        UseConnectionRegistryOnly = 0,
        AllowParentConnectionRegistry = 1,
        AllowOwnerRegistry = 2,
        AllowAny = AllowParentConnectionRegistry | AllowOwnerRegistry
    }
}
