using System;
using Org.BouncyCastle.Crypto.Engines;
using Org.BouncyCastle.Crypto.Macs;
using Org.BouncyCastle.Crypto.Parameters;
using Org.BouncyCastle.Math.EC.Rfc7748;
using Org.BouncyCastle.Utilities;

namespace SOLTEDOR.Box.Crypto
{
    /// <summary>
    /// Schlüssel und Verschlüsselung der SOLTEDOR Pakete in der Art von NaCl: Curve25519 für die Schlüssel,
    /// XSalsa20 (24 Byte Nonce, 32 Byte Schlüssel) für die Daten und Poly1305 (16 Byte) für die Signatur.
    /// Die ersten 32 Byte des Schlüsselstroms sind der Poly1305 Schlüssel, die Daten werden ab Byte 32
    /// verschlüsselt.
    /// </summary>
    public static class SoltedorCrypto
    {
        const int PolyKeyLength = 32;

        public static byte[] ComputePublicKey(byte[] privateKey)
        {
            var publicKey = new byte[X25519.PointSize];
            X25519.ScalarMultBase(privateKey, 0, publicKey, 0);
            return publicKey;
        }

        /// <summary>
        /// Shared key between the own private key and the other side's public key: Curve25519, hashed with
        /// HSalsa20 (zero nonce). Both sides get the same key.
        /// </summary>
        public static byte[] ComputeSharedKey(byte[] publicKey, byte[] privateKey)
        {
            var shared = new byte[X25519.PointSize];
            X25519.ScalarMult(privateKey, 0, publicKey, 0, shared, 0);
            return HSalsa20(shared, new byte[16]);
        }

        /// <summary>
        /// Output is as long as the input; no MAC inside.
        /// </summary>
        public static byte[] Encrypt(byte[] nonce, byte[] data, byte[] key)
        {
            return Arrays.CopyOfRange(KeyStreamXor(nonce, data, key), PolyKeyLength, PolyKeyLength + data.Length);
        }

        public static byte[] Decrypt(byte[] nonce, byte[] data, byte[] key)
        {
            return Encrypt(nonce, data, key);
        }

        public static byte[] Sign(byte[] nonce, byte[] data, byte[] key)
        {
            var mac = new Poly1305();
            mac.Init(new KeyParameter(KeyStreamXor(nonce, new byte[0], key)));
            mac.BlockUpdate(data, 0, data.Length);
            var signature = new byte[mac.GetMacSize()];
            mac.DoFinal(signature, 0);
            return signature;
        }

        public static bool Verify(byte[] signature, byte[] nonce, byte[] data, byte[] key)
        {
            return Arrays.FixedTimeEquals(signature, Sign(nonce, data, key));
        }

        /// <summary>
        /// XSalsa20 over 32 zero bytes followed by the data.
        /// </summary>
        private static byte[] KeyStreamXor(byte[] nonce, byte[] data, byte[] key)
        {
            var engine = new XSalsa20Engine();
            engine.Init(true, new ParametersWithIV(new KeyParameter(key), nonce));
            var input = Arrays.Concatenate(new byte[PolyKeyLength], data);
            var output = new byte[input.Length];
            engine.ProcessBytes(input, 0, input.Length, output, 0);
            return output;
        }

        /// <summary>
        /// HSalsa20: 20 Salsa20 rounds over key and 16-byte nonce, without the final addition; words
        /// 0, 5, 10, 15, 6, 7, 8, 9 are the result (BouncyCastle keeps this step internal).
        /// </summary>
        private static byte[] HSalsa20(byte[] key, byte[] nonce)
        {
            var x = new uint[16];
            x[0] = 0x61707865; x[5] = 0x3320646e; x[10] = 0x79622d32; x[15] = 0x6b206574;
            for (int i = 0; i < 4; i++)
            {
                x[1 + i] = BitConverter.ToUInt32(key, 4 * i);
                x[11 + i] = BitConverter.ToUInt32(key, 16 + 4 * i);
                x[6 + i] = BitConverter.ToUInt32(nonce, 4 * i);
            }

            // Spalten, dann Zeilen: je vier Viertelrunden (a, b, c, d).
            int[] q = { 0, 4, 8, 12, 5, 9, 13, 1, 10, 14, 2, 6, 15, 3, 7, 11, 0, 1, 2, 3, 5, 6, 7, 4, 10, 11, 8, 9, 15, 12, 13, 14 };
            for (int round = 0; round < 10; round++)
            {
                for (int j = 0; j < q.Length; j += 4)
                {
                    x[q[j + 1]] ^= Rotl(x[q[j]] + x[q[j + 3]], 7);
                    x[q[j + 2]] ^= Rotl(x[q[j + 1]] + x[q[j]], 9);
                    x[q[j + 3]] ^= Rotl(x[q[j + 2]] + x[q[j + 1]], 13);
                    x[q[j]] ^= Rotl(x[q[j + 3]] + x[q[j + 2]], 18);
                }
            }

            var result = new byte[32];
            int[] words = { 0, 5, 10, 15, 6, 7, 8, 9 };
            for (int i = 0; i < words.Length; i++)
            {
                Array.Copy(BitConverter.GetBytes(x[words[i]]), 0, result, 4 * i, 4);
            }
            return result;
        }

        private static uint Rotl(uint v, int c)
        {
            return (v << c) | (v >> (32 - c));
        }
    }
}
