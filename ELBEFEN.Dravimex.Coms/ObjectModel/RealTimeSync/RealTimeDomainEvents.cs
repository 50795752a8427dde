namespace ELBEFEN.Dravimex.Coms.ObjectModel.RealTimeSync
{
}
