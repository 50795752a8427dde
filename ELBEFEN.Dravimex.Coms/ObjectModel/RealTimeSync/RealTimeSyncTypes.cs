/*
 * Event delegates, the host/client mode and the byte codes that tag real-time sync transactions.
 */
using ELBEFEN.Dravimex.Coms.Serialization;

namespace ELBEFEN.Dravimex.Coms.ObjectModel.RealTimeSync
{
    public delegate void RealTimeDomainEventHandler(object sender, RealTimeDomainStateEventArgs e);
    public delegate void RealTimeObjectEventHandler(object sender, RealTimeObjectEventArgs e);


    public enum Modes : int
    {
        Host = 0,
        Client = 1
    }

    enum ObjectChangeTransactionTypes : byte
    {
        PropertyChange = 10,
    }

    enum TransactionTypes : byte
    {
        DomainState = 1,
        NewObject = 2,
        ObjectDisposed = 3,
        /// <summary>
        /// Reuses PropertyChange's value, 10, so both enums give the same byte for a property
        /// change.
        /// </summary>
        ObjectChanges = (byte)ObjectChangeTransactionTypes.PropertyChange
    }
}
