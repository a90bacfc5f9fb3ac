/*
 * Fixed values for the multi-user DESFire application: its AID, file number, the four key numbers
 * used in diversification, and its data length.
 */
namespace SOLTEDOR.Transponders.MultiUserFiles
{
    public static class MultiUserModeConstants
    {
        public static byte[] MultiUserModeAID = { 0xF5, 0x33, 0x44 };

        public const byte FileNumber = 0;

        public const byte ApplicationMasterKeyNumber = 0;

        public const byte ReadKeyNumber = 1;

        public const byte WriteKeyNumber = 2;

        public const byte DataKeyNumber = 0xFF;

        public const byte DataLength = 96;
    }
}
