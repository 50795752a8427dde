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
		Error=20,

		// Other names the hosting part (005) writes with; each stands for one of the levels above.
		Log_Info = Informational,
		Information = Informational,
		Notices = Informational,
		Normal = Informational,
		Debug = Informational,
		Log_Warning = Warning,
		Log_Error = Error,
		ErrorMessage = Error,
		Errors = Error,
		Exceptions = Error
	}
}
