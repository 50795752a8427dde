namespace ELBEFEN.Dravimex.Coms.Serialization
{
    /// <summary>
    /// Passed to a WriteHandler2 (Utils.cs); nothing in the library creates one.
    /// </summary>
    public class CallbackSerializer2
    {
    }
}
