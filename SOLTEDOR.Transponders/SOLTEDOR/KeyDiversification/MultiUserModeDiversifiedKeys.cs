/*
 * Derives the four per-card AES keys of the multi-user application from master keys. For each key,
 * CalculateDiviersifiedKeys builds a twelve-byte input from the card UID, the multi-user AID, that
 * key's number from MultiUserModeConstants and the card type, and passes it with the matching
 * master key to one shared KeyDiversificatorAes128SamAv2. The Classic methods cut six-byte Key A
 * and Key B from the diversified read and write keys, so those keys must be calculated or set
 * first.
 */
using System;
using SOLTEDOR.HelpFunctions.Encryption.KeyDiversification;
using SOLTEDOR.Transponders.MultiUserFiles;

namespace SOLTEDOR.KeyDiversification
{
    public class MultiUserModeDiversifiedKeys
    {
        private static KeyDiversificatorAes128SamAv2 KeyDiversificator = new KeyDiversificatorAes128SamAv2();

        public byte[] ApplicationMasterKey { get; set; }

        public byte[] ReadKey { get; set; }

        public byte[] WriteKey { get; set; }

        public byte[] DataKey { get; set; }

        public static MultiUserModeDiversifiedKeys CalculateDiviersifiedKeys(
            byte[] transponderUid,
            char mifareType,
            byte[] applicationMasterKey,
            byte[] readKey,
            byte[] writeKey,
            byte[] dataKey)
        {
            var result = new MultiUserModeDiversifiedKeys()
            {
                ApplicationMasterKey = GetDiversifiedKey(applicationMasterKey, transponderUid, MultiUserModeConstants.MultiUserModeAID, mifareType, MultiUserModeConstants.ApplicationMasterKeyNumber),
                ReadKey = GetDiversifiedKey(readKey, transponderUid, MultiUserModeConstants.MultiUserModeAID, mifareType, MultiUserModeConstants.ReadKeyNumber),
                WriteKey = GetDiversifiedKey(writeKey, transponderUid, MultiUserModeConstants.MultiUserModeAID, mifareType, MultiUserModeConstants.WriteKeyNumber),
                DataKey = GetDiversifiedKey(dataKey, transponderUid, MultiUserModeConstants.MultiUserModeAID, mifareType, MultiUserModeConstants.DataKeyNumber)
            };

            return result;
        }


        /// <summary>
        /// Input layout: bytes 0–6 UID, 7–9 AID, 10 key number, 11 card type. A UID shorter than
        /// seven bytes leaves zero bytes, and the char cast keeps only its low byte.
        /// </summary>
        private static byte[] GetDiversifiedKey(byte[] mifareKey, byte[] transponderUid, byte[] applicationId, char mifareType, byte keyNumber)
        {
            var mifareTypeId = (byte)mifareType;

            byte[] keyDivToken = new byte[12];
            // UID
            Array.Copy(transponderUid, 0, keyDivToken, 0, transponderUid.Length);
            // AID or sector-ID
            Array.Copy(applicationId, 0, keyDivToken, 7, applicationId.Length);
            // Key-Nummer
            keyDivToken[10] = keyNumber;
            // Mifare-Typ-ID (Classic, DESFire)
            keyDivToken[11] = mifareTypeId;

            // Key diversifizieren
            return KeyDiversificator.DiversifyAes128SamAv2(keyDivToken, mifareKey, null, 0);
        }

        public byte[] CreateClassicKeyA()
        {
            var result = new byte[6];
            // Takes the first six bytes, so ReadKey must be set and hold at least six.
            Array.Copy(this.ReadKey, result, 6);
            return result;
        }

        public byte[] CreateClassicKeyB()
        {
            var result = new byte[6];
            Array.Copy(this.WriteKey, result, 6);
            return result;
        }

    }
}
