namespace ELBEFEN.Dravimex.Logging
{
	/// <summary>
	/// Values rise with severity, so a numeric comparison orders Informational below Warning below
	/// Error.
	/// </summary>
	public enum LogEntryTypes
	{
		Informational=1,
		Warning = 10,
		Error=20
	}
}
