/*
 * Encrypts dialogs into packets and decrypts packets into dialogs for one source and target; the
 * factory calls InitEncryption right after construction.
 */
using System;
using SOLTEDOR.Dialogs;
using SOLTEDOR.Dialogs.Packet;
using SOLTEDOR.Enums.Firmware;

namespace SOLTEDOR.Communication.Encryption
{
	public interface IDeviceEncryption : IDisposable
	{
		PacketType EncryptionType { get; set; }

		void InitEncryption(SoltedorAddress source, SoltedorDevice target);

		SoltedorPacket EncryptPacket(SoltedorDialog dialog, NoncePart nonce = null);

		SoltedorDialog DecryptPacket(SoltedorPacket packet, bool isResponse = true);

		int DownloadCounter
		{
			get;
		}

	}
}
