using System;
using System.Configuration;

namespace ELBEFEN.Dravimex.Config
{
	/// <summary>
	/// Configuration support mode.
	/// </summary>
	[Flags]
	public enum ConfigurationSupportLevel : int
	{
		/// <summary>
		/// Disable all configuration support, except for ^[@] over-ride.
		/// </summary>
		None						= 0x00,
		/// <summary>
		/// Using only declarations annotated objects are considered.
		/// </summary>
		Declared					= 0x01,
		/// <summary>
		/// Share "customType" discover logic, but for IConvertible instances.
		/// </summary>
		SimpleOnly					= 0x02,
		//
		// "DISCOVER" group...
		Discover					= 0x40 + 0x00 + 0x00 + 0x00 + 0x00 + 0x00 + 0x00 + 0x00,
		//
		// MISC group...
		/// <summary>
		/// Safe recommended default...allow discovery.
		/// </summary>
		Default						= 0x40 + 0x00 + 0x00 + 0x00 + 0x00 + 0x00 + 0x00 + 0x01,
		/// <summary>
		/// Every level.
		/// </summary>
		All							= Declared | SimpleOnly | Discover | Default,
	}
}
