/*
 * Supplies relay points on demand through OpenRelayPoint.
 */
namespace ELBEFEN.Dravimex.Coms.Net.Relay
{
    public interface IRelayPointProvider
    {
        RelayPoint OpenRelayPoint();
    }
}
