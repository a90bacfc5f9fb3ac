/*
 * Moves strings into and out of SecureString and combines this with DataProtectionHelper to store
 * a SecureString as Base64 text. Encoding goes from SecureString to plain string, UTF-8 bytes,
 * protected bytes and Base64; decoding runs the same chain backwards.
 */
using System;
using System.Text;
using System.Runtime.InteropServices;
using System.Security;

namespace SOLTEDOR.HelpFunctions.Tools.Sicherheit
{
    /// <summary>
    /// Siehe: https://en.wikipedia.org/wiki/Data_Protection_API
    /// </summary>
    public static class SecureStringHelper
    {
        /// <summary>
        /// A null or empty input returns an empty SecureString, not null.
        /// </summary>
        public static SecureString ConvertToSecureString(this string clearTextString)
        {
            SecureString _tmpString = new SecureString();
            if (clearTextString != null && clearTextString.Length > 0)
            {
                foreach (char chr in clearTextString.ToCharArray())
                {
                    _tmpString.AppendChar(chr);
                }
            }

            return _tmpString;
        }

        public static string ConvertToUNSecureString(SecureString secureString)
        {
            IntPtr unmanagedString = IntPtr.Zero;
            try
            {
                // The characters sit in an unmanaged buffer only long enough to build the managed
                // string; the finally block zeroes and frees that buffer even if the conversion
                // throws.
                unmanagedString = Marshal.SecureStringToGlobalAllocUnicode(secureString);
                return Marshal.PtrToStringUni(unmanagedString);
            }
            finally
            {
                Marshal.ZeroFreeGlobalAllocUnicode(unmanagedString);
            }
        }

        public static string Base64Encode(SecureString source, bool protectedbyUser = false)
        {
            string data = ConvertToUNSecureString(source);
            var plainText = System.Text.Encoding.UTF8.GetBytes(data);
            // If protection fails, Protect returns null and Convert.ToBase64String throws
            // ArgumentNullException.
            var protectedData = DataProtectionHelper.Protect(plainText, protectedbyUser);
            return Convert.ToBase64String(protectedData);
        }

        public static SecureString Base64Decode(string base64EncodedData, bool protectedbyUser = false)
        {
            var encryptedData = Convert.FromBase64String(base64EncodedData);
            // A failed Unprotect likewise returns null, which makes GetString throw.
            var plainText = DataProtectionHelper.Unprotect(encryptedData, protectedbyUser);
            return ConvertToSecureString( System.Text.Encoding.UTF8.GetString(plainText));
        }
    }
}
