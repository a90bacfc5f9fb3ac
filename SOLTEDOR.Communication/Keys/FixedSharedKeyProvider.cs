/*
 * Supplies one preset shared key for every request, ignoring both addresses and the target's
 * public key.
 */
using System.Security.Cryptography;
using SOLTEDOR.Dialogs;

namespace SOLTEDOR.Communication.Keys
{
    public class FixedSharedKeyProvider : IKeyProvider
    {
        public CryptoKey StoredSharedKey { get; set; }

        public FixedSharedKeyProvider(CryptoKey sharedKey)
        {
            this.StoredSharedKey = sharedKey;
        }

        public CryptoKey GetSharedKey(SoltedorAddress sourceAddress, SoltedorAddress targetAddress, byte[] targetPublicKey)
        {
            return this.StoredSharedKey;
        }
    }
}
