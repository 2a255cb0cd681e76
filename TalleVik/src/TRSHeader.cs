/*
 * Defines a fixed header layout for marshaling: tag, command, command check, length and checksum.
 */
using System.Runtime.InteropServices;

namespace TalleVik
{
	/// <summary>
	/// Pack = 1 removes padding, so the marshaled header spans exactly 8 bytes.
	/// </summary>
	[StructLayout(LayoutKind.Sequential, Pack = 1)]
	internal sealed class TRSHeader
	{
		[MarshalAs(UnmanagedType.ByValArray, SizeConst = 2)]
		public byte[] HeaderTag = new byte[2];

		public byte Cmd;

		public byte CmdCheck;

		public ushort Len;

		public ushort CheckSum;
	}
}
