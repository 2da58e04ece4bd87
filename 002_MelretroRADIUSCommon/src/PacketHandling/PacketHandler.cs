/*
 * ProcessPacket returns 0 without reading its data or packet arguments.
 */
using Melretro.RADIUS.Common;

namespace PacketHandling
{
	internal class PacketHandler
	{
		public PacketHandler(byte a)
		{
		}

		public int ProcessPacket(byte[] data, RadiusPacket packet)
		{
			return 0;
		}
	}
}
