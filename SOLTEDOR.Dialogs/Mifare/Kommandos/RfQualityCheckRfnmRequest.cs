/*
 * Request with command code 198 carrying a remote station address, a channel byte and a two-byte
 * remote sync word. BuildByteData and FillFromByteData handle these fields in the same order, and
 * ComputeRemoteSyncWord derives the sync word from an address serial.
 */
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare.Kommandos
{
    public class RfQualityCheckRfnmRequest : SoltedorDialog
    {
        public static byte DialogCommand = 198;

        public SoltedorAddress RemoteStation { get; set; }

        public byte Channel { get; set; }

        public byte[] RemoteSyncWord { get; set; }

        public RfQualityCheckRfnmRequest()
            : base(DialogCommand, (SoltedorDialogAccessRightFlags)767)
        {
            RemoteSyncWord = new byte[2];
            // The public constructor sets one retry and a timeout of 80, while the private one
            // keeps the base defaults.
            Retries = 1;
            Timeout = 80;
        }

        private RfQualityCheckRfnmRequest(byte command, SoltedorDialogAccessRightFlags accessRights)
            : base(command, accessRights)
        {
            RemoteSyncWord = new byte[2];
        }

        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            writer.Write(RemoteStation);
            writer.Write(Channel);
            writer.Write(RemoteSyncWord);
        }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            RemoteStation = new SoltedorAddress();
            reader.ReadObject(RemoteStation);
            Channel = reader.ReadByte();
            RemoteSyncWord = reader.ReadBytes(2);
        }

        /// <summary>
        /// Takes serial bytes 3 and 2 in that order. For example, serial 0A 0B 0C 0D gives 0D 0C. A
        /// serial shorter than four bytes throws IndexOutOfRangeException.
        /// </summary>
        public static byte[] ComputeRemoteSyncWord(SoltedorAddress address)
        {
            byte[] serial = address.Serial;
            return new[] { serial[3], serial[2] };
        }
    }
}
