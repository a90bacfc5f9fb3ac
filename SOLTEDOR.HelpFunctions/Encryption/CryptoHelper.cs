using SOLTEDOR.HelpFunctions.Tools.Sicherheit;

namespace SOLTEDOR.HelpFunctions.Encryption
{
    public static class CryptoHelper
    {
        /// <summary>
        /// Entschlüsselt eine mit SecureStringHelper.Base64Encode (DPAPI) geschützte Verbindungszeichenkette.
        /// </summary>
        /// <param name="encrypted">Base64-Text aus der .config-Datei</param>
        /// <param name="protectedbyUser">false: Maschinen-Schlüssel, true: Benutzer-Schlüssel</param>
        public static string DecryptConnectionString(string encrypted, bool protectedbyUser)
        {
            return SecureStringHelper.ConvertToUNSecureString(SecureStringHelper.Base64Decode(encrypted, protectedbyUser));
        }
    }
}
