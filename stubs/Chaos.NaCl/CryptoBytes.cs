// Stand-in for Chaos.NaCl.CryptoBytes (the Chaos.NaCl library is not served): only the two members that
// 001's SoltedorCommunicationEncryption calls.
namespace Chaos.NaCl
{
    public static class CryptoBytes
    {
        /// <summary>
        /// True when both arrays hold the same bytes; every byte is compared, whatever differs first.
        /// </summary>
        public static bool ConstantTimeEquals(byte[] x, byte[] y)
        {
            if (x.Length != y.Length) return false;

            int diff = 0;
            for (int i = 0; i < x.Length; i++)
            {
                diff |= x[i] ^ y[i];
            }
            return diff == 0;
        }

        /// <summary>
        /// Overwrites the array with zeros, so that no key stays in memory.
        /// </summary>
        public static void Wipe(byte[] data)
        {
            System.Array.Clear(data, 0, data.Length);
        }
    }
}
