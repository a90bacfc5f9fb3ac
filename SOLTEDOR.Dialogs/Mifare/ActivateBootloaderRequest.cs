/*
 * Asks the device to restart into its bootloader, using command 0x2B. The payload is a 24-byte
 * nonce followed by a 128-byte signature (VTag), and it is written and read in that order.
 */
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
    /// <summary>
    /// Fordert einen Neustart im Bootloader an.
    /// </summary>
    public class ActivateBootloaderRequest : SoltedorDialog
    {
        /// <summary>
        /// This field is public, static and writable. ActivateBootloaderResponse reads it, so the
        /// request and the response share one command byte.
        /// </summary>
        public static byte DialogCommand = 0x2B;

        /// <summary>
        /// Nonce (24 Byte)
        /// </summary>
        public byte[] Nonce { get; set; }

        /// <summary>
        /// Signatur (128 Byte)
        /// </summary>
        public byte[] VTag { get; set; }

        /// <summary>
        /// Erstellt ein Bootloader-Acitvation-Request-Objekt
        /// </summary>
        public ActivateBootloaderRequest()
            : base(ActivateBootloaderRequest.DialogCommand, SoltedorDialogAccessRightFlags.Master | SoltedorDialogAccessRightFlags.Service | SoltedorDialogAccessRightFlags.Confidential)
        {
            // 60 steps of 50 ms give 3 seconds, in place of StandardTimeout.
            this.Timeout = 60;
            // These zero-filled buffers set the sizes that both FillFromByteData overloads read.
            this.Nonce = new byte[24];
            this.VTag = new byte[128];
        }

        private ActivateBootloaderRequest(byte command, SoltedorDialogAccessRightFlags accessRights)
            : base(command, accessRights)
        {
        }

        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            writer.Write(this.Nonce);
            writer.Write(this.VTag);
        }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            // Reads as many bytes as the current arrays hold, so replacing Nonce or VTag with
            // another size changes the read length.
            this.Nonce = reader.ReadBytes(this.Nonce.Length);
            this.VTag = reader.ReadBytes(this.VTag.Length);
        }

        public override void FillFromByteData(byte[] bytes)
        {
            // Copies into the existing arrays, so bytes needs at least 152 bytes (24 + 128) or
            // BlockCopy throws. Unlike the base overload, RawPayload is not set here.
            System.Buffer.BlockCopy(bytes, 0, this.Nonce, 0, Nonce.Length);
            System.Buffer.BlockCopy(bytes, Nonce.Length, this.VTag, 0, VTag.Length);
        }
    }
}
