/*
 * Holds the parts of a nonce, namely a time value, a counter, a sub-counter and eight random
 * bytes, and moves them to and from binary form through the shared binary reader and writer base.
 * CreateNewNonce fills a fresh instance for sending, and FillFromByteData restores one from
 * received bytes.
 */
using System;
using System.Text;
using System.IO;
using SOLTEDOR.HelpFunctions.Tools;
using SOLTEDOR.HelpFunctions.Tools.Binary;
using System.Security.Cryptography;
using SOLTEDOR.HelpFunctions.Tools.Sicherheit;

namespace SOLTEDOR.Communication.Encryption
{
    public class NoncePart : SoltedorBinaryBase
    {
        public long Time;
        public uint Counter;
        public uint SubCounter;
        public byte[] Random;

        /// <summary>
        /// One generator is shared by all instances and reused for every new nonce.
        /// </summary>
        static RandomNumberGenerator Rng = RandomNumberGenerator.Create();

        public NoncePart()
        {
            // Mindestwerte
            this.Counter = 0;
            this.SubCounter = 0;
            this.Time = 0;
            this.Random = new byte[8];
        }

        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            writer.Write(this.Time);
            writer.Write(this.Counter);
            writer.Write(this.SubCounter);
            writer.Write(this.Random);
        }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            this.Time = reader.ReadInt64();
            this.Counter = reader.ReadUInt32();
            this.SubCounter = reader.ReadUInt32();
            // Fields are read in exactly the order BuildByteData writes them, so changing either
            // order breaks decoding.
            this.Random = reader.ReadBytes(8);
        }

        public static NoncePart CreateNewNonce(int counter, int subCounter = 0)
        {
            var result = new NoncePart();
            result.Counter = (uint)counter;
            result.SubCounter = (uint)subCounter;
            result.Time = DatumUhrzeit.ConvertDatumInUnixZeit(DateTime.UtcNow);
            Rng.GetBytes(result.Random);

            return result;
        }
    }
}
