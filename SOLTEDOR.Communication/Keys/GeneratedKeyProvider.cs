namespace SOLTEDOR.Communication.Keys
{
    using System;

    using SOLTEDOR.Dialogs;
    using SOLTEDOR.HelpFunctions.Extensions;
    using SOLTEDOR.HelpFunctions.Tools;

    /// <summary>
    /// Derives every shared key from one fixed private key and the target's public key. The
    /// addresses are ignored.
    /// </summary>
    public class GeneratedKeyProvider : IKeyProvider
    {
        /// <summary>
        /// Der private Schlüssel des Users. Normalerweise vorgegeben von Portallogik.
        /// </summary>
        public CryptoKey PrivateKey { get; set; }

        /// <summary>
        /// Addresse des Initiators. Normalerweise die manuelle
        /// </summary>
        public SoltedorAddress SourceAddress { get; set; }

        private ICryptoKeyGenerator keyGenerator = new MontgomeryCurve25519KeyGenerator();

        /// <summary>
        /// Erstellt einen shared key von privatem Schlüssel und dem zu erhaltenden public key vom Zielgerät.
        /// </summary>
        public CryptoKey GetSharedKey(SoltedorAddress sourceAddress, SoltedorAddress targetAddress, byte[] targetPublicKey)
        {
            // The public key is checked first, so a missing public key is reported before a
            // missing private key.
            targetPublicKey.ExceptionIfIsNull("targetPublicKey");

            if (this.PrivateKey == null)
            {
                throw new InvalidOperationException("Can't generate shared key. Private Key is missing.");
            }

            return keyGenerator.CreateSharedFromPublicAndPrivateKey(this.PrivateKey, targetPublicKey);
        }
    }
}
