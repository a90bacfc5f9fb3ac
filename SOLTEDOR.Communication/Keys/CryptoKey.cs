/*
 * Keeps a key in a SecureString and converts it implicitly to and from strings and byte arrays.
 * Byte arrays are stored as a hex string and turned back with HexStringToByteArray, so the
 * conversions from bytes to key and from key to bytes must keep the same hex format.
 */
using System;
using System.Security;
using SOLTEDOR.HelpFunctions.Tools.Sicherheit;
using SOLTEDOR.HelpFunctions.Tools;

namespace SOLTEDOR.Communication.Keys
{
    public class CryptoKey
    {
        SecureString SecuredKey;

        public CryptoKey(string clearKey)
        {
            SecuredKey = SecureStringHelper.ConvertToSecureString(clearKey);
        }

        public CryptoKey(SecureString secureKey)
        {
            SecuredKey = secureKey;
        }

        public String ToReadableString()
        {
            // Each call yields a plain managed string holding the key.
            return SecureStringHelper.ConvertToUNSecureString(SecuredKey);
        }

        public static implicit operator string(CryptoKey key)
        {
            // A null key gives NotSet as a string and, further below, an empty byte array.
            if (key == null) return "NotSet";
            return key.ToReadableString();
        }

        public static implicit operator CryptoKey(string keyString)
        {
            return new CryptoKey(keyString);
        }

        public static implicit operator CryptoKey(SecureString keySecureString)
        {
            return new CryptoKey(keySecureString);
        }

        public static implicit operator byte[](CryptoKey key)
        {
            if (key == null) return new byte[0];
            return TypConvertierungen.HexStringToByteArray(key.ToReadableString());
        }

        public static implicit operator CryptoKey(byte[] keyBytes)
        {
            return new CryptoKey(TypConvertierungen.ByteArrayToHexString(keyBytes, false, '.'));
        }
    }
}
