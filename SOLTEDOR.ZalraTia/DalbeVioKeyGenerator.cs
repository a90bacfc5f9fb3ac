using SOLTEDOR.Communication.Keys;
using System;

namespace SOLTEDOR.ZalraTia
{
    /// <summary>
    /// Key derivation through its own sollebex instance; Dispose releases that instance.
    /// </summary>
    public class DalbeVioKeyGenerator : ICryptoKeyGenerator
    {
        private sollebex.sollebex _SolleBex;

        public DalbeVioKeyGenerator()
        {
            _SolleBex = new sollebex.sollebex();
        }

        public CryptoKey CreatePublicFromPrivateKey(CryptoKey securePrivateKey)
        {
            return (CryptoKey)CreatePublicFromPrivateKey(securePrivateKey.ToReadableString());
        }

        /// <summary>
        /// The string overload takes the public key first, so the arguments are swapped here on
        /// purpose to match it.
        /// </summary>
        public CryptoKey CreateSharedFromPublicAndPrivateKey(CryptoKey securePrivateKey, CryptoKey securePublicKey)
        {
            return (CryptoKey)CreateSharedFromPublicAndPrivateKey(securePublicKey.ToReadableString(), securePrivateKey.ToReadableString());
        }
        /// <summary>
        /// Creates a public key from a given private key. both keys should always be a 32byte random generated key.
        /// </summary>
        /// <param name="privateKey">32byte privatekey as hexadecimal string</param>
        /// <returns>public key</returns>
        public string CreatePublicFromPrivateKey(string privateKey)
        {
            // Both keys are passed on as hexadecimal strings; the form of the returned key is set
            // by Create_PublicFromPrivateKey.
            return _SolleBex.Create_PublicFromPrivateKey(privateKey);
        }

        /// <summary>
        /// Creates a shared key from a given public and private key. both keys should always be a 32byte random generated key.
        /// </summary>
        /// <param name="publicKey">32 byte public key as hexadecimal string</param>
        /// <param name="privateKey">32byte privatekey as hexadecimal string</param>
        /// <returns>shared key</returns>
        public string CreateSharedFromPublicAndPrivateKey(string publicKey, string privateKey)
        {
            return _SolleBex.Create_SharedFromPublicAndPrivateKey(publicKey, privateKey);
        }
        public void Dispose()
        {
            if (_SolleBex != null)
            {
                _SolleBex.CleanUp();
                _SolleBex = null;
            }
            GC.SuppressFinalize(this);
        }

    }
}
