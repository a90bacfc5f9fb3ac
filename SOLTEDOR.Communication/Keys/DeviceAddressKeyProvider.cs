/*
 * Holds key entries indexed by a device-and-source address string and turns them into shared keys
 * on request. AddKey stores each DeviceKeyLine under the string built by GetDictionaryKey.
 * GetSharedKey looks up the same string, putting the target in the device slot. An entry with a
 * private key has its shared key derived by a Curve25519 generator from that private key and the
 * target's public key; otherwise the stored shared key is returned as is.
 */
using System;
using System.Collections.Generic;
using SOLTEDOR.Dialogs;
using SOLTEDOR.HelpFunctions.Tools;

namespace SOLTEDOR.Communication.Keys
{
    public class DeviceAddressKeyProvider : IKeyProvider
    {
        /// <summary>
        /// Keys are exact strings, so a lookup only hits when both addresses convert to the same
        /// text as when the entry was added.
        /// </summary>
        private IDictionary<string, DeviceKeyLine> KeyTable;
        private ICryptoKeyGenerator keyGenerator = new MontgomeryCurve25519KeyGenerator();

        public DeviceAddressKeyProvider()
        {
            KeyTable = new Dictionary<string, DeviceKeyLine>();
        }

        public CryptoKey GetSharedKey(SoltedorAddress sourceAddress, SoltedorAddress targetAddress, byte[] targetPublicKey)
        {
            // Same argument order as AddKey: the target takes the device slot and the source comes
            // second.
            string key = GetDictionaryKey(targetAddress, sourceAddress);
            DeviceKeyLine deviceKey = null;
            if (KeyTable.ContainsKey(key))
            {
                deviceKey = KeyTable[key];
            }else
            {
                // A missing entry is treated as an error, not as a null result.
                throw new InvalidOperationException(string.Format("No KeyLine-Entry found for addresses {0}", key));
            }
            CryptoKey resultSharedKey = null;
            if (deviceKey.PrivateKey != null)
            {
                // The private key takes precedence over any stored shared key. The target public
                // key is passed as a dot-separated hex string.
                resultSharedKey = keyGenerator.CreateSharedFromPublicAndPrivateKey(deviceKey.PrivateKey, targetPublicKey.ByteArrayToHexString(false, '.'));
            }
            else
            {
                // This is null if the entry was loaded with both key columns empty.
                resultSharedKey = deviceKey.SharedKey;
            }
            return resultSharedKey;
        }

        public void AddKey(DeviceKeyLine line)
        {
            string key = GetDictionaryKey(line.DeviceAddress, line.SourceAddress);
            // Dictionary.Add throws ArgumentException when the same device-source pair is added
            // twice.
            KeyTable.Add(key, line);
        }

        /// <summary>
        /// Returns a string key for internal access to dictionary.
        /// </summary>
        /// <param name="deviceAddress">device addresse</param>
        /// <param name="sourceAddress">source addresse</param>
        /// <returns>key for dictionary</returns>
        public string GetDictionaryKey(SoltedorAddress deviceAddress, SoltedorAddress sourceAddress)
        {
            // Relies on an implicit conversion from SoltedorAddress to string. The key takes the
            // form "device-source", or just "device" when there is no source.
            string key = deviceAddress;
            if (sourceAddress != null)
            {
                key += "-" + sourceAddress;
            }
            return key;
        }
    }
}
