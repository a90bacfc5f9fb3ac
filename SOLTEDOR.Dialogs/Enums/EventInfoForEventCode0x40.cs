using System;
using SOLTEDOR.HelpFunctions;

namespace SOLTEDOR.Enums
{
	/// <summary>
	/// The event info for a SoltedorEvent with code 0x40 has the following meaning:
	/// </summary>
	[Flags]
	public enum EventInfoForEventCode0x40 : int
	{
		/// <summary>
		/// Everything was okay
		/// </summary>
		Info_Value_0_OK = 0,

		/// <summary>
		/// An error occurred when writting on a transponder
		/// </summary>
		Info_Value_1_WriteFehler = 32, // 0x0020

		/// <summary>
		/// The sector key for the sector we need was not found.
		/// </summary>
		Info_Value_2_SectorKeyNotFound = 64, // 0x0040

		/// <summary>
		/// Future use
		/// </summary>
		Info_Value_3_FutureUse = 96, // 0x0060

		/// <summary>
		/// Future use
		/// </summary>
		Info_Value_4_FutureUse = 128, // 0x0080

		/// <summary>
		/// Future use
		/// </summary>
		Info_Value_5_FutureUse = 160, // 0x00A0

		/// <summary>
		/// Future use
		/// </summary>
		Info_Value_6_FutureUse = 192, // 0x00C0

		/// <summary>
		/// Future use
		/// </summary>
		Info_Value_7_FutureUse = 224, // 0x00E0
	}
}
