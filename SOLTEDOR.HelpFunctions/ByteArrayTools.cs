/*
 * Computes 16- and 32-bit CRC checksums over byte arrays using 256-entry lookup tables that static
 * field initializers build once. Both checksums handle the low bit first: the register starts as
 * all ones, each byte is XORed into its low byte to pick a table entry, and that entry is XORed
 * with the register shifted right by eight. ByteArrayTools only forwards byte-array comparison to
 * ArrayHelper.
 */
using System;
using NLog;

namespace SOLTEDOR.HelpFunctions.Tools
{
	// Die Tabellen sind statische Werte, die am Anfang aufgebaut und dann nicht mehr veraendert werden.
	public static class CRC16_32
	{
		private const ushort polynomial16 = 0x8408;
		private const uint polynomial32 = 0xEDB88320;
		private static ushort[] table16 = InitializeTable16();
		private static uint[] table32 = InitializeTable32();

		private static ushort[] InitializeTable16()
		{
			ushort[] table = new ushort[256];
			// Each entry is the index after eight right shifts, with the polynomial XORed in
			// whenever a one bit falls out.
			for (int i = 0; i < table.Length; ++i)
			{
				ushort temp = (ushort)i;
				for (byte j = 8; j > 0; --j)
				{
					if ((temp & 1) == 1)
					{
						temp = (ushort)((temp >> 1) ^ polynomial16);
					}
					else
						temp >>= 1;
				}
				table[i] = temp;
			}
			return table;
		}

		private static uint[] InitializeTable32()
		{
			uint[] table = new uint[256];
			for (int i = 0; i < table.Length; ++i)
			{
				uint temp = (uint)i;
				for (int j = 8; j > 0; --j)
				{
					if ((temp & 1) == 1)
					{
						temp = (temp >> 1) ^ polynomial32;
					}
					else
						temp >>= 1;
				}
				table[i] = temp;
			}
			return table;
		}

		public static ushort CRC16ComputeChecksum(byte[] bytes)
		{
			ushort crc = 0xffff;
			for (int i = 0; i < bytes.Length; ++i)
			{
				int index = (crc & 0xff) ^ bytes[i];
				crc = (ushort)(crc >> 8);
				crc = (ushort)(crc ^ table16[index]);
			}
			return crc;
		}

		public static uint CRC32ComputeChecksum(byte[] bytes)
		{
			uint crc = 0xffffffff;
			for (int i = 0; i < bytes.Length; ++i)
			{
				uint index = (crc ^ bytes[i]) & 0xff;
				crc = (crc >> 8);
				crc = crc ^ table32[index];
			}
			return crc;
		}

		/// <summary>
		/// BitConverter uses the machine's byte order, so on little-endian machines the low
		/// checksum byte comes first.
		/// </summary>
		public static byte[] CRC16_ComputeChecksumBytes(byte[] bytes)
		{
			return BitConverter.GetBytes(CRC16ComputeChecksum(bytes));
		}
		public static byte[] CRC32_ComputeChecksumBytes(byte[] bytes)
		{
			return BitConverter.GetBytes(CRC32ComputeChecksum(bytes));
		}
	}

	public static class ByteArrayTools
	{
		public static bool ArraysAreEqual(byte[] array1, byte[] array2)
		{
			return ArrayHelper.ArraysAreEqual<byte>(array1,array2);
		}
	}
}
