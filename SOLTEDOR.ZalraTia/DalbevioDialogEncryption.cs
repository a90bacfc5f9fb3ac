/*
 * Builds and reads device packets for one target through a sollebex instance. The public
 * InitEncryption copies the target's routing (addresses, packet type, counter, keys) into a fresh
 * instance and keeps the device for its version. EncryptPacket turns a dialog's bytes and command
 * into a packet, choosing the download counter by strict or non-strict mode. DecryptPacket unpacks
 * raw bytes and lets a factory pick the dialog class from the command byte. EncryptionType both
 * reads and writes the instance's crypto and signature flags.
 */
using SOLTEDOR.Communication.Dialoge;
using SOLTEDOR.Communication.Encryption;
using SOLTEDOR.Communication.Exceptions;
using SOLTEDOR.Dialogs;
using SOLTEDOR.Dialogs.Packet;
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools;
using NLog;
using System;

namespace SOLTEDOR.ZalraTia
{
    /// <summary>
    /// Packet encryption built on a sollebex instance; InitEncryption must run before
    /// EncryptPacket, DecryptPacket or EncryptionType, which all use that instance.
    /// </summary>
    public class DalbevioDialogEncryption : IDeviceEncryption
    {
        private static readonly Logger logger = LogManager.GetCurrentClassLogger();

        private sollebex.sollebex SolleBex;
        private IPacketCounter Counter;

        private Communication.SoltedorDevice TargetDevice;

        /// <summary>
        /// Reads the live counter from the instance, so it fails while SolleBex is null, before
        /// init or after Dispose.
        /// </summary>
        public int DownloadCounter => SolleBex.RTI_iPkt_Counter;

        public void InitEncryption(SoltedorAddress source, Communication.SoltedorDevice target)
        {
            // Kept because DecryptPacket needs the device version to choose the dialog class.
            this.TargetDevice = target;

            Communication.SoltedorRouting rt = target.Routing;

            InitEncryption(source, rt.Address, rt.PacketType, rt.Counter, rt.PublicKey, rt.SharedKey);
        }

        private void InitEncryption(SoltedorAddress source, SoltedorAddress target, PacketType packageType, IPacketCounter counter,
            string publicKey = "", string sharedKey = "")
        {
            this.Counter = counter;
            // A new sollebex instance is created on every init, so settings from a former target
            // do not carry over.
            this.SolleBex = new sollebex.sollebex();

            //Absender Definieren
            this.SolleBex.RTI_bSrcDeviceTyp = source.AddressType;
            this.SolleBex.RTI_iSrcDeviceSNr = source.GetSerialAsHexInt();

            //Ziel Definieren
            this.SolleBex.RTI_bDstDeviceTyp = target.AddressType;
            this.SolleBex.RTI_iDstDeviceSNr = target.GetSerialAsHexInt();

            //Paket Typ wählen
            this.SolleBex.RTI_bPkt_Type = (byte)packageType;
            if(packageType.HasFlag(PacketType.Encryption))
            {
                this.SolleBex.RTI_bCrypto = 1;
            }
            else
            {
                this.SolleBex.RTI_bCrypto = 0;
            }
            // The setter rewrites the type and crypto bytes and sets signature, nonce and
            // auto-increment from StrictCounterMode; it runs before the next two lines, so
            // auto-increment ends up off even in strict mode.
            this.EncryptionType = packageType;

            // Starts from the current download counter without advancing it; EncryptPacket sets
            // the counter again for each packet.
            this.SolleBex.RTI_iPkt_Counter = counter.GetCurrentCounterDownload();
            this.SolleBex.RTI_AutoIncrPktCounter = false;

            this.SolleBex.RTI_sPublicKey32 = publicKey;
            this.SolleBex.RTI_sSharedKey32 = sharedKey;


            this.SolleBex.TZI_SetLocalAsUTC = false;

            // Default only; EncryptPacket overwrites it with each dialog's Timeout.
            this.SolleBex.RTI_bPkt_Timeout = (byte)60;
            this.SolleBex.RTI_iAliveTime = 0;

            //Gateway oder RF
            this.SolleBex.RTI_bInterface = 0;
            this.SolleBex.RTI_sInterfaceData6 = "0100FFFF0000";
            // A target address type of 99 selects interface 1 with its own interface data; every
            // other type keeps interface 0.
            if (target.AddressType == 99)
            {
                this.SolleBex.RTI_bInterface = 1;
                this.SolleBex.RTI_sInterfaceData6 = "020000000000";
            }

        }

        public SoltedorPacket EncryptPacket(SoltedorDialog dialog, NoncePart nonce = null)
        {
            if (dialog == null) throw new ArgumentNullException("dialog", "dialog object was not set. Can't encrypt null.");
            // Only the internally managed nonce is supported, so any supplied nonce is rejected.
            if (nonce != null) throw new NotImplementedException("Diese Klasse unterstützt eine vorgegebene Nonce nicht. Bitte SoltedorCommunicationEncryption verwenden.");

            // Stays as the sentinel when the dialog has no own type, meaning no settings need
            // restoring afterwards.
            PacketType orig = PacketType.PacketNotInitialized; //should never be set
            if (dialog.PacketType != PacketType.PacketNotInitialized)
            {
                // Captures the current flags plus the stored type byte so the init settings can be
                // restored after this packet.
                orig = this.EncryptionType | (PacketType)this.SolleBex.RTI_bPkt_Type;
                // Switches the instance to the dialog's own type for this packet only.
                this.EncryptionType = dialog.PacketType;
            }

            byte[] data = dialog.BuildByteData();
            string command = CommandByteConverter.GetCommandString(dialog.Command);

            this.SolleBex.RTI_bPkt_Timeout = dialog.Timeout;
            // Strict mode advances the counter, so each packet gets a new value; otherwise packets
            // reuse the current value.
            if (this.EncryptionType.HasFlag(PacketType.StrictCounterMode))
            {
                //we use strict counting
                this.SolleBex.RTI_iPkt_Counter = this.Counter.GetNextCounterDownload();
            }
            else
            {
                //we use non strict counting
                this.SolleBex.RTI_iPkt_Counter = this.Counter.GetCurrentCounterDownload();
            }

            SoltedorPacket dp = SoltedorPacket.FromByteArray(this.SolleBex.Build_AnyPacketData(command, data));

            // Restores the saved type so later dialogs without their own type use the settings
            // from InitEncryption.
            if (orig != PacketType.PacketNotInitialized)
            {
                this.EncryptionType = orig;
            }
            dialog.CorrespondingPacket = dp;
            return dp;
        }

        public SoltedorDialog DecryptPacket(SoltedorPacket packet, bool isResponse = true)
        {
            byte _bCommand = 0;
            string _srData = "";
            // Overwritten by Unpack_Packet; any nonzero return throws before these values are
            // used.
            byte _bStat = 0x80;
            // _bCommand and _bStat are filled in by Unpack_Packet; _bCommand then selects the dialog
            // class.
            int error = this.SolleBex.Unpack_Packet(TypConvertierungen.ByteArrayToHexString(packet.RawPacket, false), ref _bCommand, ref _bStat, ref _srData);

            if (error != 0) throw new SOLTEDORInvalidEncryptionOrPacketException("Paket konnte nicht ausgepackt werden. Status: " + error);

            byte[] data = TypConvertierungen.HexStringToByteArray(_srData);
            // Uses the device from the public InitEncryption overload; the command byte and
            // version decide which dialog type fills from the data.
            SoltedorDialog dialog = SoltedorDialogFactory.GetSoltedorDialogObject(_bCommand, this.TargetDevice.Version, isResponse);
                dialog.FillFromByteData(data);
            dialog.CorrespondingPacket = packet;
            return dialog;
        }

        public PacketType EncryptionType
        {
            get
            {
                // Only StrictCounterMode and Encryption are rebuilt; other bits written through
                // the setter are not reported here. Setting Encryption|StrictCounterMode, for
                // example, reads back as both flags.
                PacketType ret = 0;
                if (this.SolleBex.RTI_bSignature == 1)
                {
                    ret = ret | PacketType.StrictCounterMode;
                }
                if (this.SolleBex.RTI_bCrypto == 1)
                {
                    ret = ret | PacketType.Encryption;
                }
                return ret;
            }
            set
            {
                //Paket Typ wählen
                this.SolleBex.RTI_bPkt_Type = (byte)value;

                // Cleared first so a value without Encryption turns encryption off instead of
                // keeping the old state.
                this.SolleBex.RTI_bCrypto = 0;
                if (value.HasFlag(PacketType.Encryption))
                {
                    this.SolleBex.RTI_bCrypto = 1;
                }

                this.SolleBex.RTI_bSignature = 0;
                this.SolleBex.RTI_NonceEnabled = false;
                this.SolleBex.RTI_AutoIncrPktCounter = false;
                // Strict mode switches signature, nonce and auto-increment on together; without it
                // all three are off.
                if (value.HasFlag(PacketType.StrictCounterMode))
                {
                    this.SolleBex.RTI_bSignature = 1;
                    this.SolleBex.RTI_NonceEnabled = true;
                    this.SolleBex.RTI_AutoIncrPktCounter = true;
                }
            }
        }


        public void Dispose()
        {
            // The null check makes a second Dispose skip CleanUp; the other members then find
            // SolleBex null.
            if (this.SolleBex != null)
            {
                this.SolleBex.CleanUp();
                this.SolleBex = null;
            }
            GC.SuppressFinalize(this);
        }
    }
}
