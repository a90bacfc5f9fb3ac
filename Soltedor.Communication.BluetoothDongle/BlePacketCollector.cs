/*
 * Splits outgoing byte arrays into numbered fragments of at most 18 payload bytes, and reassembles
 * incoming fragments into one array. Each received fragment goes into an array slot chosen by its
 * index; a caller checks HasFinalPacket, builds the message with ConstructCompletePacket and can
 * Clear the slots before the next message.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace Soltedor.Communication.BluetoothDongle
{
    public class BlePacketCollector
    {
        public const int PacketMtuLength = 18;

        /// <summary>
        /// Holds one slot per expected fragment, sized by MaxIndex; it stays null until the first
        /// valid fragment arrives.
        /// </summary>
        private BlePacket[] packets = null;

        public void AddPacket(byte[] packet)
        {
            BlePacket bpacket = new BlePacket();
            bpacket.FillFromByteData(packet);
            // Fragments with a zero index or count, or with an index beyond the count, are dropped
            // without notice.
            if (bpacket.MaxIndex == 0 || bpacket.Index == 0 || bpacket.Index > bpacket.MaxIndex)
            {
                return;
            }
            // A fragment announcing a different count starts a new message and discards the slots
            // already filled.
            if (this.packets == null || this.packets.Length != bpacket.MaxIndex)
            {
                this.packets = new BlePacket[bpacket.MaxIndex];
            }
            this.packets[bpacket.Index - 1] = bpacket;
        }

        public byte[] ConstructCompletePacket()
        {
            byte[] packet = null;

            // A capacity of 18 × 255 = 4590 bytes fits the most payload that a byte-sized count
            // can announce.
            using (MemoryStream sr = new MemoryStream(PacketMtuLength * 255))
            {
                for (int i = 0; i < this.packets.Length; i++)
                {
                    sr.Write(this.packets[i].Payload, 0, this.packets[i].Payload.Length);
                }
                sr.Flush();
                int paketlength = (int)sr.Position;

                packet = new byte[paketlength];
                // GetBuffer returns the stream's whole internal buffer, so only the first Position
                // bytes are copied.
                Array.Copy(sr.GetBuffer(), 0, packet, 0, paketlength);
            }

            return packet;
        }

        public bool HasFinalPacket()
        {
            if (this.packets == null || this.packets.Length == 0)
            {
                return false;
            }
            else
            {
                // Returns true once the slot for the highest index holds its fragment; the other
                // slots are not examined.
                BlePacket finalPacket = this.packets[this.packets.Length - 1];
                if (finalPacket != null)
                {
                    if (finalPacket.IsFinalPacket)
                    {
                        return true;
                    }
                }
                return false;
            }
        }

        public void Clear()
        {
            this.packets = null;
        }

        /// <summary>
        /// Generates a series of BlePackets from a byte array that must be send
        /// to a WakeupCard. The PacketCollector is used within the driver to collect
        /// them
        /// </summary>
        /// <param name="bytesToSplit">The Bytes that must be splitted to BlePackets</param>
        public static IEnumerable<BlePacket> GenerateBlePackets(byte[] bytesToSplit)
        {
            var packetCount = bytesToSplit.Length / (double)PacketMtuLength;
            // For 40 bytes, 40 / 18 ≈ 2.22 rounds up to 3 fragments carrying 18, 18 and 4 bytes;
            // an empty array yields none.
            int maxIdx = (int)Math.Ceiling(packetCount);
            byte currPacket = 1;
            int remBytes = bytesToSplit.Length;
            int offset = 0;
            while (remBytes > 0)
            {
                int len = Math.Min(remBytes, PacketMtuLength);
                BlePacket bpkg = new BlePacket();
                bpkg.Index = currPacket;
                bpkg.MaxIndex = (byte)maxIdx;
                bpkg.Payload = new byte[len];
                Buffer.BlockCopy(bytesToSplit, offset, bpkg.Payload, 0, len);
                yield return bpkg;
                remBytes -= len;
                offset += len;
                currPacket++;

            }
        }
    }
}
