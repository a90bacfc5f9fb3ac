/*
 * Describes how to reach a device: its address, keys, packet counter and three flag bytes for
 * nonce, signature and encryption. PacketType is computed from those bytes, and writing it
 * rewrites them, so the bytes and the packet type are two views of one state. The constructors and
 * Clone all set the bytes through that property. This normalises each byte to 0 or 1.
 */
namespace SOLTEDOR.Communication
{
    using System;

    using SOLTEDOR.Communication.Encryption;
    using SOLTEDOR.Communication.Keys;
    using SOLTEDOR.Dialogs;
    using SOLTEDOR.Enums.Firmware;

    /// <summary>
    /// Alle Parameter die auf einem Gerät anwesend sein sollen bevor er zum Zielgerät kommunizieren kann.
    /// Erstmal die DeviceAddress, PublicKey vom Gerät, der CryptoKey als SharedKey um sich im Netzwerk zu identifizieren,
    /// eine IPacketCounter Instanz um Nachrichten zurückzuverfolgen und paketTyp welchen es sendet, Nonce, Signature und Crypto.
    /// </summary>
    
    [Serializable]
    public class SoltedorRouting : ICloneable
    {
        public SoltedorAddress Address { get; set; }

        public CryptoKey SharedKey { get; set; }

        public CryptoKey PublicKey { get; set; }

        public IPacketCounter Counter { get; set; }

        public byte Crypto { get; set; }
        
        public byte Signature { get; set; }

        public byte Nonce { get; set; }

        public PacketType PacketType {
            get
            {
                PacketType packetType = 0;
                // Reading treats either byte equal to 1 as reliable, and only the exact value 1
                // counts. A Crypto value of 2, for example, reads as not encrypted.
                if(this.Signature == 1 || this.Nonce == 1)
                {
                    packetType |= PacketType.ReliablePacket;
                }
                if(this.Crypto == 1)
                {
                    packetType |= PacketType.EncryptedData;
                }

                return packetType;
            }
            set
            {
                // Writing sets Nonce and Signature together, so a routing with only one of them at
                // 1 cannot be produced through this setter.
                if (value.HasFlag(PacketType.ReliablePacket))
                {
                    this.Nonce = 1;
                    this.Signature = 1;
                }
                else
                {
                    this.Nonce = 0;
                    this.Signature = 0;
                }
                if (value.HasFlag(PacketType.EncryptedData))
                {
                    this.Crypto = 1;
                }
                else
                {
                    this.Crypto = 0;
                }
            } 
        }

        public SoltedorRouting()
        {
            // Each routing built this way gets its own counter starting at 0 and a packet type
            // with no flags.
            this.Counter = new SimpleInMemoryPaketCounter();
        }

        public SoltedorRouting(SoltedorAddress destinationAddress, CryptoKey publicKey, CryptoKey sharedKey, IPacketCounter counter, byte nonce, byte signature, byte crypto)
        {
            this.Address = destinationAddress;
            this.PublicKey = publicKey;
            this.SharedKey = sharedKey;
            this.Counter = counter;
            this.Nonce = nonce;
            this.Signature = signature;
            this.Crypto = crypto;

            // Writing 0 resets all three bytes just assigned, and they are then rebuilt from the
            // parameters, so reliable needs both nonce and signature at 1. For example, nonce 1,
            // signature 0, crypto 1 ends as Nonce 0, Signature 0, Crypto 1.
            PacketType = 0;
            if (nonce == 1 && signature == 1)
            {
                PacketType |= PacketType.ReliablePacket;
            }
            if (crypto == 1)
            {
                PacketType |= PacketType.EncryptedData;
            }
        }

        public SoltedorRouting(SoltedorAddress destinationAddress, CryptoKey publicKey, CryptoKey sharedKey, IPacketCounter counter, PacketType packetType)
        {
            this.Address = destinationAddress;
            this.PublicKey = publicKey;
            this.SharedKey = sharedKey;
            this.Counter = counter;

            this.PacketType = packetType;
        }

        public object Clone()
        {
            // The byte constructor normalises first, then the initializer applies this routing's
            // packet type as read from the getter. So a source with nonce 1 and signature 0 clones
            // with both at 1. The clone shares the same Counter instance.
            return new SoltedorRouting(this.Address, this.PublicKey, this.SharedKey, this.Counter, this.Nonce, this.Signature, this.Crypto)
                {
                    PacketType = this.PacketType  
                };
        }

    }
}
