/*
 * Hashes a password with SHA-512 over the password bytes followed by the salt, and creates salts
 * with the platform's cryptographic random generator. The public Encoder field decides how the
 * password becomes bytes, so checking a stored hash needs the same encoding.
 */
using System;
using System.Text;
using System.Security.Cryptography;

namespace SOLTEDOR.HelpFunctions.Tools.Sicherheit
{
    public class SaltedHashGenerator
    {
        public Encoding Encoder;

        public SaltedHashGenerator()
        {
            Encoder = Encoding.Default;
        }

        /// <summary>
        /// A null or empty password gives null; salt must not be null, since its length is read. A
        /// 3-byte password with a 16-byte salt gives 19 input bytes and a 64-byte hash.
        /// </summary>
        public byte[] CreateSaltedHash(string pwd, byte[] salt)
        {
            int length;
            byte[] pwdByteArray, hash;

            if (String.IsNullOrEmpty(pwd) == false)
            {
                pwdByteArray = Encoder.GetBytes(pwd);
                length = pwdByteArray.Length;

                byte[] passwordAndSaltArray = new byte[length + salt.Length];
                System.Array.Copy(pwdByteArray, 0, passwordAndSaltArray, 0, length);
                System.Array.Copy(salt, 0, passwordAndSaltArray, length, salt.Length);

                using (HashAlgorithm sha512 = SHA512.Create())
                {
                    hash = sha512.ComputeHash(passwordAndSaltArray);
                }
            }
            else
            {
                return null;
            }

            return hash;
        }

        /// <summary>
        /// The 64-byte hash becomes 128 uppercase hex characters; the null hash of an empty
        /// password becomes an empty string.
        /// </summary>
        public string CreateSaltedHashAsString(string pwd, byte[] salt)
        {
            var saltedHash = CreateSaltedHash(pwd, salt);
            return TypConvertierungen.ByteArrayToHexString(saltedHash);
        }

        /// <summary>
        /// Erzeugt einen zufälligen ByteArray mit der angegebenen Länge. Zum Beispiel für Salted Hash verwendet.
        /// </summary>
        /// <param name="length">Länge des Salt, bitte nicht zu kurz wählen</param>
        /// <returns></returns>
        public static byte[] CreateNewSalt(int length)
        {
            byte[] salt = new byte[length];
            using (RandomNumberGenerator rnd = RandomNumberGenerator.Create())
            {
                rnd.GetBytes(salt);
            }
            return salt;
        }
    }
}
