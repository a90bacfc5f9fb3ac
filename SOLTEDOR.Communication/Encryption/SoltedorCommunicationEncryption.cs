/*
 * Turns dialogs into signed, optionally encrypted packets for one target device, and turns
 * received packets back into dialogs. InitEncryption must run first, because it sets the source
 * address, the target, a cloned routing and the default packet type that every later call uses.
 * Sending builds the packet, adds a nonce and encrypts when the packet type asks for it, then
 * appends a CRC32 checksum or a keyed signature. Receiving checks the length byte, parses the
 * packet, verifies the checksum or signature, decrypts, and finally parses the dialog for the
 * target's version.
 */
using System;
using System.Linq;
using SOLTEDOR.HelpFunctions.Tools;
using SOLTEDOR.Dialogs.Packet;
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.Communication.Exceptions;
using SOLTEDOR.Dialogs;
using SOLTEDOR.Communication.Dialoge;
using SOLTEDOR.Box.Crypto;
using System.Security.Cryptography;
using Chaos.NaCl;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Communication.Encryption
{
    public class SoltedorCommunicationEncryption : IDeviceEncryption, IDisposable
    {
        SoltedorAddress SourceAddress;
        SoltedorDevice Target;
        SoltedorRouting Routing;

        /// <summary>
        /// Index of the length byte, which must equal the count of all bytes that follow it.
        /// </summary>
        const int LenPosition = 12;

        public SoltedorCommunicationEncryption()
        {

        }

        public int DownloadCounter
        {
            get
            {
                // Requires InitEncryption to have run, since Routing is null until then.
                return this.Routing.Counter.GetCurrentCounterDownload();
            }
        }

        public PacketType EncryptionType { get; set; }

        public void Dispose()
        {
            this.Target = null;
            GC.SuppressFinalize(this);
        }

        public SoltedorPacket EncryptPacket(SoltedorDialog dialog, NoncePart nonce = null)
        {
            var result = new SoltedorPacket();
            result.Source = this.SourceAddress;
            result.Target = this.Routing.Address;
            result.PacketType = GeneratePacketType(dialog);
            result.Timeout = dialog.Timeout;
            result.Data = dialog.BuildLayer7Data();

            // ErstelleNonce
            byte[] nonceBytes = null;
            byte[] sharedKey = null;
            // Nonce and shared key are set only when NonceEncrypted is present, and the encryption
            // and signing below reuse them.
            if (result.PacketType.HasFlag(PacketType.NonceEncrypted))
            {
                sharedKey = this.Routing.SharedKey;

                if (nonce == null)
                {
                    nonceBytes = GenerateNonce(sharedKey);
                }
                else
                {
                    nonceBytes = nonce.BuildByteData();
                }

                result.Nonce = nonceBytes;
            }

            // Verschlüssele Daten
            if (result.PacketType.HasFlag(PacketType.Encrypted))
            {
                result.Data = SoltedorCrypto.Encrypt(nonceBytes, result.Data, sharedKey);
            }

            // Erstelle Signatur
            var resultBytes = result.BuildByteData();
            // The signature covers the serialized packet, including the nonce and any encrypted
            // data, so it must be computed after both are in place; the raw packet is those bytes
            // followed by the signature.
            result.Signature = GenerateSignature(result, resultBytes, nonceBytes, sharedKey);
            result.RawPacket = ArrayHelper.Concat(resultBytes, result.Signature);

            // The shared key bytes are wiped once encryption and signing are finished.
            if (sharedKey != null) CryptoBytes.Wipe(sharedKey);

            dialog.CorrespondingPacket = result;

            return result;
        }

        private static byte[] GenerateSignature(SoltedorPacket packet, byte[] resultWithoutSignature, byte[] nonceBytes, byte[] sharedKey)
        {
            byte[] result;

            if (!packet.PacketType.HasFlag(PacketType.NonceEncrypted))
            {
                result = CRC16_32.CRC32_ComputeChecksumBytes(resultWithoutSignature);
            }
            else
            {
                // Der Hashwert wird im Nonce Feld zu Berechnung genutzt.
                result = SoltedorCrypto.Sign(nonceBytes, resultWithoutSignature, sharedKey);
            }
            return result;
        }

        private byte[] GenerateNonce(byte[] sharedKey)
        {
            // Nonce-based packets need a 32-byte shared key; anything else stops here before the
            // download counter is advanced.
            if (sharedKey == null ||
                sharedKey.Length != 32) throw new InvalidOperationException(string.Format("SharedKey is missing. Can't encrypt data for {0}.", this.Routing.Address));

            NoncePart nonce = NoncePart.CreateNewNonce(this.Routing.Counter.GetNextCounterDownload());
            return nonce.BuildByteData();
        }

        private PacketType GeneratePacketType(SoltedorDialog dialog)
        {
            // A dialog asking only for plain Layer7 takes the packet type configured for this
            // device; any other type is kept as the dialog sets it.
            if (dialog.PacketType == PacketType.Layer7) return this.EncryptionType;
            return dialog.PacketType;
        }

        public SoltedorDialog DecryptPacket(SoltedorPacket packet, bool isResponse = true)
        {
            // Length is checked on the raw bytes before parsing, and the signature is checked
            // before decrypting, so altered or truncated packets fail with
            // SOLTEDORInvalidEncryptionOrPacketException.
            ValidatePacketBytes(packet.RawPacket);
            packet.ReadRawPacket();

            // Validiere Integrität/Plausibilität des Pakets
            byte[] sharedKey = CheckSignature(packet);

            // Entschlüsseln des Layer7 Pakets
            if (packet.PacketType.HasFlag(PacketType.Encrypted))
            {
                byte[] data = SoltedorCrypto.Decrypt(packet.Nonce, packet.Data, sharedKey);

                packet.Data = data;
            }

            var result = ExtractSoltedorDialog(packet, isResponse);

            result.CorrespondingPacket = packet;

            return result;
        }

        private SoltedorDialog ExtractSoltedorDialog(SoltedorPacket packet, bool isResponse)
        {
            return SoltedorDialogFactory.ParseSoltedorDialog(packet, isResponse, this.Target.Version);
        }

        private byte[] CheckSignature(SoltedorPacket packet)
        {
            PacketType packetType = packet.PacketType;
            // The last 4 bytes hold a CRC32 checksum, or the last 16 hold a signature when
            // NonceEncrypted is set. For example, a 40-byte signed packet checks bytes 0–23
            // against bytes 24–39.
            int signatureLength = 4;
            byte[] sharedKey = null;

            if (packetType.HasFlag(PacketType.NonceEncrypted))
            {
                sharedKey = this.Routing.SharedKey;
                signatureLength = 16;
            }

            int checkLength = packet.RawPacket.Length - signatureLength;
            byte[] dataWithOutChecksum = ArrayHelper.SliceArray(packet.RawPacket, 0, checkLength);
            byte[] expectedCheck = ArrayHelper.SliceArray(packet.RawPacket, checkLength, signatureLength);

            if (!packetType.HasFlag(PacketType.NonceEncrypted))
            {
                var actualCheck = CRC16_32.CRC32_ComputeChecksumBytes(dataWithOutChecksum);

                if (!CryptoBytes.ConstantTimeEquals(expectedCheck, actualCheck))
                {
                    throw new SOLTEDORInvalidEncryptionOrPacketException("Checksum of packet is invalid!");
                }
            }
            else
            {
                // Der Hashwert wird im Nonce Feld zu Berechnung genutzt.
                if (!SoltedorCrypto.Verify(expectedCheck, packet.Nonce, dataWithOutChecksum, sharedKey))
                {
                    throw new SOLTEDORInvalidEncryptionOrPacketException("Signature of packet is invalid!");
                }
            }
            // The key is returned so DecryptPacket can decrypt with the same key used for
            // verification; it is null for packets without a nonce.
            return sharedKey;
        }

        public void InitEncryption(SoltedorAddress source, SoltedorDevice target)
        {
            this.SourceAddress = source;
            this.Target = target;
            this.Routing = (SoltedorRouting)target.Routing.Clone();
            this.EncryptionType = target.Routing.PacketType;
        }

        private void ValidatePacketBytes(byte[] rawPacket)
        {
            // At least 13 bytes are needed to read the length byte at index 12.
            if (rawPacket.Length < LenPosition + 1)
            {
                throw new SOLTEDORInvalidEncryptionOrPacketException(String.Format("Packet shorter than minimum size {0}. Length: {1}", LenPosition, rawPacket.Length));
            }

            byte lenValue = rawPacket[LenPosition];
            // For a 30-byte packet, the byte at index 12 must be 17, the count of bytes after it.
            int actuelLen = rawPacket.Length - LenPosition - 1;

            if (lenValue != actuelLen)
            {
                throw new SOLTEDORInvalidEncryptionOrPacketException(String.Format("Packet Length {0} doesn't match the actual Length: {1}", lenValue, actuelLen));
            }
        }
    }
}
