/*
 * Creates random private keys and derives public and shared keys through SoltedorCrypto, either as
 * raw bytes or wrapped in CryptoKey.
 */
using System.Text;
using SOLTEDOR.Box.Crypto;
using System.Security.Cryptography;

namespace SOLTEDOR.Communication.Keys
{
    public class MontgomeryCurve25519KeyGenerator : IKeyGenerator, ICryptoKeyGenerator
    {
        /// <summary>
        /// One random generator is shared by all instances.
        /// </summary>
        static RandomNumberGenerator RNG = RandomNumberGenerator.Create();

        public byte[] CreateKey(int lengthInBytes)
        {
            byte[] keyData = new byte[lengthInBytes];
            RNG.GetBytes(keyData);
            return keyData;
        }

        public byte[] CreatePublicKey(byte[] myPrivateKey)
        {
            return SoltedorCrypto.ComputePublicKey(myPrivateKey);
        }

        public byte[] CreateSharedKey(byte[] myPrivateKey, byte[] someonesPublicKey)
        {
            // SoltedorCrypto takes the other side's public key first and its own private key
            // second.
            return SoltedorCrypto.ComputeSharedKey(someonesPublicKey, myPrivateKey);
        }

        public CryptoKey CreatePublicFromPrivateKey(CryptoKey securePrivateKey)
        {
            // The CryptoKey argument converts implicitly to bytes, and the result converts back
            // into a CryptoKey through its hex string.
            return (CryptoKey)CreatePublicKey(securePrivateKey);
        }

        public CryptoKey CreateSharedFromPublicAndPrivateKey(CryptoKey securePrivateKey, CryptoKey securePublicKey)
        {
            return (CryptoKey)CreateSharedKey(securePrivateKey, securePublicKey);
        }
    }
}
