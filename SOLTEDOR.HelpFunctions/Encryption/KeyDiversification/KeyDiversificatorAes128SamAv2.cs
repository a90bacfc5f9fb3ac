using System;
using System.Security.Cryptography;

namespace SOLTEDOR.HelpFunctions.Encryption.KeyDiversification
{
    /// <summary>
    /// AES-128-Schlüsseldiversifizierung nach NXP AN10922, wie sie der SAM AV2 rechnet:
    /// CMAC über D = 0x01 ‖ M, wobei D auf 32 Bytes aufgefüllt wird.
    /// </summary>
    public class KeyDiversificatorAes128SamAv2
    {
        /// <param name="divInput">Diversifizierungs-Eingabe M (z.B. UID ‖ AID ‖ Key-Nummer ‖ Typ)</param>
        /// <param name="key">16-Byte AES-Basisschlüssel</param>
        /// <param name="systemIdentifier">optionaler System-Identifier, der an M angehängt wird (null: keiner)</param>
        /// <param name="systemIdentifierLength">Anzahl der Bytes des System-Identifiers</param>
        /// <returns>16-Byte diversifizierter Schlüssel</returns>
        public byte[] DiversifyAes128SamAv2(byte[] divInput, byte[] key, byte[] systemIdentifier, int systemIdentifierLength)
        {
            // D = 0x01 ‖ M, mit 0x80 00.. auf 32 Bytes aufgefüllt
            var d = new byte[32];
            d[0] = 0x01;
            Array.Copy(divInput, 0, d, 1, divInput.Length);
            int length = 1 + divInput.Length;
            if (systemIdentifier != null)
            {
                Array.Copy(systemIdentifier, 0, d, length, systemIdentifierLength);
                length += systemIdentifierLength;
            }
            if (length < 32) d[length] = 0x80;

            using (var aes = Aes.Create())
            {
                aes.Key = key;
                aes.IV = new byte[16];
                aes.Mode = CipherMode.CBC;
                aes.Padding = PaddingMode.None;
                // CMAC-Unterschlüssel: K1 = L << 1, K2 = K1 << 1, mit L = AES(0)
                byte[] k1 = ShiftLeftXor(aes.CreateEncryptor().TransformFinalBlock(new byte[16], 0, 16));
                byte[] subKey = length < 32 ? ShiftLeftXor(k1) : k1;
                for (int i = 0; i < 16; i++) d[16 + i] ^= subKey[i];

                byte[] cbc = aes.CreateEncryptor().TransformFinalBlock(d, 0, 32);
                var result = new byte[16];
                Array.Copy(cbc, 16, result, 0, 16);
                return result;
            }
        }

        private static byte[] ShiftLeftXor(byte[] block)
        {
            var shifted = new byte[16];
            for (int i = 0; i < 16; i++)
            {
                shifted[i] = (byte)((block[i] << 1) | (i < 15 ? block[i + 1] >> 7 : 0));
            }
            if ((block[0] & 0x80) != 0) shifted[15] ^= 0x87;
            return shifted;
        }
    }
}
