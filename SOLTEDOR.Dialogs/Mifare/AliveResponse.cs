/*
 * Parses and rebuilds the reply to command 0x62, whose payload grows in optional layers.
 * FillFromByteData reads a status byte through ReadStatusByte and then a fixed 61-byte identity
 * part. If bytes remain, it reads a channel byte, then the long block in
 * FillLongAliveDataFromByteData, then a 16-byte signature, stopping wherever the data ends. The
 * flags ContainsChannel, IsLongAlive and ContainsDeviceAuthSignature record which layers were
 * present, and BuildByteData and ToString test them to decide what to emit. Inside the long block,
 * the firmware revision picks one of two 17-byte tails, so both layouts give the same block
 * length.
 */
using System.Text;
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Extensions;
using SOLTEDOR.HelpFunctions.Tools;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
    public class AliveResponse : SoltedorDialog
    {
        /// <summary>
        /// Marker values for the RTC_Valid byte.
        /// </summary>
        public const byte RTCIsValid = 0x1A;
        public const byte RTCIsInvalid = 0xA1;
        /// <summary>
        /// Firmware revisions below this value carry the SS_ fields after RDState, and revisions at
        /// or above it carry BluetoothAddress, EndDeviceConnectionState, ScanListUpdate and
        /// FutureUse2; for example, revision 7275 takes the first layout and 7276 the second.
        /// </summary>
        public const int RevisionOfBluetoothChange = 7276;
        /// <summary>
        /// Set true only by FillLongAliveDataFromByteData, after the whole long block has been
        /// read; BuildByteData and ToString test it to include that block.
        /// </summary>
        public bool IsLongAlive { get; set; }

        public SoltedorAddress TypUID { get; set; }

        public byte[] CPUID { get; set; }

        public byte[] PublicKey { get; set; }

        public byte Routingeintragsnummer { get; set; }

        public int DownloadCount { get; set; }

        public int UploadCount { get; set; }

        public byte Crypto { get; set; }

        public byte Signatur { get; set; }

        public byte Nonce { get; set; }

        /// <summary>
        /// True when a byte followed Nonce in the parsed data; BuildByteData writes Channel only
        /// when this is set.
        /// </summary>
        public bool ContainsChannel { get; set; }

        public byte Channel { get; set; }

        public long Seconds { get; set; }

        public int SubSeconds { get; set; }

        public byte RTC_Valid { get; set; }

        public byte FirmwareversionMain{ get; set; }

        public byte FirmwareversionSub { get; set; }

        public int FirmwareversionRevision { get; set; }

        public int ApplicationCRC { get; set; }

        public int BootloaderCRC { get; set; }

        public byte AccessTime { get; set; }

        public byte Res { get; set; }

        public byte Eventoutputlevel { get; set; }

        public EventOutputActivation EventOutputActivation { get; set; }

        public FunctionUnlock FunctionUnlock { get; set; }

        public DeviceServiceTests DeactivatedDeviceFunctions { get; set; }

        public byte[] FutureUse { get; set; }

        public int DBRevision { get; set; }

        public uint LastExistingEventInDB { get; set; }

        public uint FirstExistingEventInDB { get; set; }

        public int Inputstate { get; set; }

        public int Outputstate { get; set; }

        public int EeCyclesOperating { get; set; }

        public int EeDaysOperating { get; set; }

        public int EeDaysOperatingLastEvent { get; set; }

        public BatteryInfoResetDataset Batteriedaten { get; set; }

        public byte SFState { get; set; }

        public int RDState { get; set; }

        public byte SS_Status { get; set; }

        public SoltedorAddress SS_DeviceTypSnr { get; set; }

        public int SS_DownloadCount { get; set; }

        public byte SS_Crypto { get; set; }

        public byte SS_Signature { get; set; }

        public byte SS_Nonce { get; set; }

        public int SS_FwVersion { get; set; }

        public byte[] BluetoothAddress { get; set; }

        public RfnmEndDeviceConnectionState EndDeviceConnectionState { get; set; }

        public ScanListUpdate ScanListUpdate { get; set; }

        public byte[] FutureUse2 { get; set; }

        /// <summary>
        /// Batt_UL counts in units of 16 mV, so a raw 200 gives 3200. Batteriedaten must not be
        /// null here; both constructors create it.
        /// </summary>
        public int Batt_UL_In_Millivolt { get { return Batteriedaten.Batt_UL * 16; } }

        /// <summary>
        /// True only after FillFromByteData found more bytes beyond a complete long block and read
        /// 16 of them.
        /// </summary>
        public bool ContainsDeviceAuthSignature { get; set; }

        public byte[] DeviceAuthSignature { get; set; }

        /// <summary>
        /// The default arrays have the same sizes FillFromByteData reads (12, 32, 4, 6, 9 and 16
        /// bytes), so an instance that was never parsed still builds fields of those lengths.
        /// </summary>
        public AliveResponse() :
            base(AliveRequest.DialogCommand, SoltedorDialogAccessRightFlags.NoAccessAllowed)
        {
            TypUID = new SoltedorAddress();
            CPUID= new byte[12];
            PublicKey = new byte[32];
            FutureUse = new byte[4];

            Batteriedaten = new BatteryInfoResetDataset();

            SS_DeviceTypSnr = new SoltedorAddress();
            BluetoothAddress = new byte[6];
            FutureUse2 = new byte[9];
            DeviceAuthSignature = new byte[16];
        }

        /// <summary>
        /// Lets a subclass such as AutoAliveRequest supply its own command and access rights while
        /// getting the same pre-sized buffers as the public constructor.
        /// </summary>
        protected AliveResponse(byte command, SoltedorDialogAccessRightFlags accessRights) : 
            base(command, accessRights)
        {
            TypUID = new SoltedorAddress();
            CPUID = new byte[12];
            PublicKey = new byte[32];
            FutureUse = new byte[4];

            Batteriedaten = new BatteryInfoResetDataset();

            SS_DeviceTypSnr = new SoltedorAddress();
            BluetoothAddress = new byte[6];
            FutureUse2 = new byte[9];
            DeviceAuthSignature = new byte[16];
        }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            // This is a virtual call, so subclasses can change how the leading status byte is
            // handled; AutoAliveRequest overrides it with an empty body, so its data starts
            // directly at TypUID.
            ReadStatusByte(reader);

            // The fixed part is 5 + 12 + 32 + 1 + 4 + 4 + 1 + 1 + 1 = 61 bytes after the status
            // byte, and a short alive ends after Nonce.
            TypUID = SoltedorAddress.FromByteArray(reader.ReadBytes(5));
            CPUID = reader.ReadBytes(12);

            PublicKey = reader.ReadBytes(32);
            Routingeintragsnummer = reader.ReadByte();
            // The counters arrive unsigned and are cast to int, so in the default unchecked
            // context a count of 0xFFFFFFFF is stored as -1.
            DownloadCount = (int)reader.ReadUInt32();
            UploadCount = (int)reader.ReadUInt32();
            Crypto = reader.ReadByte();
            Signatur = reader.ReadByte();
            Nonce = reader.ReadByte();

            // Each optional layer is read only if data remains. 62 bytes after the status byte
            // give a channel-only alive; more data continues into the long block, and anything
            // after that is taken as the 16-byte signature.
            if (false == reader.IsAtEnd())
            {
                Channel = reader.ReadByte();
                ContainsChannel = true;

                // Returning early leaves IsLongAlive and ContainsDeviceAuthSignature false, which
                // keeps BuildByteData and ToString from using the long block.
                if (reader.IsAtEnd())
                    return;

                FillLongAliveDataFromByteData(reader);

                if (reader.IsAtEnd())
                    return;

                DeviceAuthSignature = reader.ReadBytes(16);
                ContainsDeviceAuthSignature = true;
            }
        }

        /// <summary>
        /// Reads a 110-byte block in strict wire order: 93 bytes up to RDState, then a 17-byte tail
        /// whose layout depends on FirmwareversionRevision, which is read earlier in this same
        /// block.
        /// </summary>
        private void FillLongAliveDataFromByteData(SoltedorBinaryReader reader)
        {
            // The unsigned seconds value is cast to long, so it turns negative only above
            // long.MaxValue; BuildByteData casts it back to ulong.
            Seconds = (long)reader.ReadUInt64();
            SubSeconds = (int)reader.ReadUInt32();
            RTC_Valid = reader.ReadByte();

            FirmwareversionMain = reader.ReadByte();
            FirmwareversionSub = reader.ReadByte();
            FirmwareversionRevision = (int)reader.ReadUInt32();

            ApplicationCRC = (int)reader.ReadUInt32();
            BootloaderCRC = (int)reader.ReadUInt32();

            AccessTime = reader.ReadByte();
            Res = reader.ReadByte();

            Eventoutputlevel = reader.ReadByte();
            EventOutputActivation = (EventOutputActivation)reader.ReadByte();
            // Flag enums are read as 16-bit values and cast without checking, so bits with no
            // named member are kept as they arrive.
            FunctionUnlock = (FunctionUnlock)reader.ReadUInt16();
            DeactivatedDeviceFunctions = (DeviceServiceTests)reader.ReadUInt16();
            FutureUse = reader.ReadBytes(4);

            DBRevision = (int)reader.ReadUInt32();

            LastExistingEventInDB = reader.ReadUInt32();
            FirstExistingEventInDB = reader.ReadUInt32();

            Inputstate = (int)reader.ReadUInt32();
            Outputstate = (int)reader.ReadUInt32();

            EeCyclesOperating = (int)reader.ReadUInt32();
            // These are read as UInt16 and widened to int, so they stay within 0 to 65535 after
            // parsing.
            EeDaysOperating = reader.ReadUInt16();
            EeDaysOperatingLastEvent = reader.ReadUInt16();

            // Delegates the next 21 bytes to the battery dataset, filling the existing
            // Batteriedaten instance in place.
            Batteriedaten.FillFromByteData(reader);

            SFState = reader.ReadByte();
            RDState = (int)reader.ReadUInt32();

            // This test needs FirmwareversionRevision, read above. Both branches consume 17 bytes
            // (1+5+4+1+1+1+4 and 6+1+1+9), so the block length does not depend on the branch.
            if (FirmwareversionRevision < RevisionOfBluetoothChange)
            {
                SS_Status = reader.ReadByte();
                SS_DeviceTypSnr = SoltedorAddress.FromByteArray(reader.ReadBytes(5));
                SS_DownloadCount = (int)reader.ReadUInt32();
                SS_Crypto = reader.ReadByte();
                SS_Signature = reader.ReadByte();
                SS_Nonce = reader.ReadByte();
                SS_FwVersion = (int) reader.ReadUInt32();
            }
            else
            {
                BluetoothAddress = reader.ReadBytes(6);

                EndDeviceConnectionState = (RfnmEndDeviceConnectionState)reader.ReadByte();
                ScanListUpdate = (ScanListUpdate)reader.ReadByte();
                FutureUse2 = reader.ReadBytes(9);
            }

            // Set last, so the flag is true only when every field above was read.
            IsLongAlive = true;
        }

        /// <summary>
        /// Writes fields in the same order FillFromByteData reads them after the status byte,
        /// emitting Channel and the long block only when their flags are set. The same revision
        /// test picks which tail to write, so FirmwareversionRevision must be set before building.
        /// </summary>
        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            writer.Write(TypUID);
            writer.Write(CPUID);

            writer.Write(PublicKey);
            writer.Write(Routingeintragsnummer);
            writer.Write(DownloadCount);
            writer.Write(UploadCount);
            writer.Write(Crypto);
            writer.Write(Signatur);
            writer.Write(Nonce);

            if (ContainsChannel)
                writer.Write(Channel);

            if (IsLongAlive)
            {
                // Casts back to the unsigned types that FillLongAliveDataFromByteData read for
                // these fields.
                writer.Write((ulong)Seconds);
                writer.Write((uint)SubSeconds);
                writer.Write(RTC_Valid);

                writer.Write(FirmwareversionMain);
                writer.Write(FirmwareversionSub);
                writer.Write(FirmwareversionRevision);

                writer.Write((uint)ApplicationCRC);
                writer.Write((uint)BootloaderCRC);

                writer.Write(AccessTime);
                writer.Write(Res);

                writer.Write(Eventoutputlevel);
                writer.Write((byte)EventOutputActivation);

                writer.Write((ushort)FunctionUnlock);
                writer.Write((ushort)DeactivatedDeviceFunctions);
                writer.Write(FutureUse);

                writer.Write((uint)DBRevision);

                writer.Write(LastExistingEventInDB);
                writer.Write(FirstExistingEventInDB);

                writer.Write((uint)Inputstate);
                writer.Write((uint)Outputstate);

                writer.Write((uint)EeCyclesOperating);
                writer.Write((ushort)EeDaysOperating);
                writer.Write((ushort)EeDaysOperatingLastEvent);

                writer.Write(Batteriedaten);
                
                writer.Write(SFState);
                writer.Write((uint)RDState);

                // Uses the same revision threshold as reading, so a parsed instance is rebuilt
                // with the tail it came with.
                if (FirmwareversionRevision < RevisionOfBluetoothChange)
                {
                    writer.Write(SS_Status);
                    writer.Write(SS_DeviceTypSnr.ToByteArray());
                    writer.Write((uint)SS_DownloadCount);
                    writer.Write(SS_Crypto);
                    writer.Write(SS_Signature);
                    writer.Write(SS_Nonce);
                    writer.Write((uint)SS_FwVersion);
                }
                else
                {
                    writer.Write(BluetoothAddress);

                    writer.Write((byte)EndDeviceConnectionState);
                    writer.Write((byte)ScanListUpdate);
                    writer.Write(FutureUse2);
                }
            }
        }

        /// <summary>
        /// Lists fields as key-value lines after the base description, showing each optional group
        /// under the same flags used for serialization. Channel also appears for a long alive, even
        /// when ContainsChannel is false.
        /// </summary>
        public override string ToString()
        {
            var sb = new StringBuilder();
            sb.AppendLine(base.ToString());

            sb.AddKeyValueLine("TypUID", TypUID.ToStringAsIdentityValue());
            sb.AddKeyValueLine("CPUID", TypConvertierungen.ByteArrayToHexString(CPUID, false, '.'));
            sb.AddKeyValueLine("PublicKey", TypConvertierungen.ByteArrayToHexString(PublicKey, false, '.'));
            sb.AddKeyValueLine("Routingeintragsnummer", Routingeintragsnummer.ToString());
            sb.AddKeyValueLine("Downloadcount", DownloadCount.ToString());
            sb.AddKeyValueLine("Uploadcount", UploadCount.ToString());
            sb.AddKeyValueLine("Crypto", Crypto.ToString());
            sb.AddKeyValueLine("Signatur", Signatur.ToString());
            sb.AddKeyValueLine("Nonce", Nonce.ToString());

            if (ContainsChannel || IsLongAlive)
                sb.AddKeyValueLine("Channel", Channel.ToString());

            if (IsLongAlive)
            {
                sb.AddKeyValueLine("Seconds", Seconds.ToString());
                sb.AddKeyValueLine("SubSeconds", SubSeconds.ToString());
                // Printed in hex so it can be compared with RTCIsValid (1A) and RTCIsInvalid (A1).
                sb.AddKeyValueLine("RTC_Valid", RTC_Valid.ToString("X2"));

                sb.AddKeyValueLine("FirmwareversionMain", FirmwareversionMain.ToString());
                sb.AddKeyValueLine("FirmwareversionSub", FirmwareversionSub.ToString());
                sb.AddKeyValueLine("Revision", FirmwareversionRevision.ToString());

                sb.AddKeyValueLine("ApplicationCRC", ApplicationCRC.ToString());
                sb.AddKeyValueLine("BootloaderCRC", BootloaderCRC.ToString());

                sb.AddKeyValueLine("AccessTime", AccessTime.ToString());
                sb.AddKeyValueLine("Res", Res.ToString());

                sb.AddKeyValueLine("Eventoutputlevel", Eventoutputlevel.ToString());
                sb.AddKeyValueLine("EventOutputActivation", EventOutputActivation.ToString());
                sb.AddKeyValueLine("FunctionUnlock", FunctionUnlock.ToString());
                sb.AddKeyValueLine("DeactivatedDeviceFunction", DeactivatedDeviceFunctions.ToString());
                // Only the number of reserved bytes is shown, not their content.
                sb.AddKeyValueLine("FutureUse (reservierte Bytes)", FutureUse.Length.ToString());

                sb.AddKeyValueLine("DBRevision", DBRevision.ToString());

                sb.AddKeyValueLine("LastExistingEventInDB", LastExistingEventInDB.ToString());
                sb.AddKeyValueLine("FirstExistingEventInDB", FirstExistingEventInDB.ToString());

                sb.AddKeyValueLine("Inputstate", Inputstate.ToString());
                sb.AddKeyValueLine("Outputstate", Outputstate.ToString());

                sb.AddKeyValueLine("EeCyclesOperating", EeCyclesOperating.ToString());
                sb.AddKeyValueLine("EeDaysOperating", EeDaysOperating.ToString());
                sb.AddKeyValueLine("EeDaysOperatingLastEvent", EeDaysOperatingLastEvent.ToString());

                sb.AddKeyValueLine("Batt_WS", Batteriedaten.Batt_WS.ToString());
                sb.AddKeyValueLine("Batt_CAP", Batteriedaten.Batt_CAP.ToString() + "%");
                sb.AddKeyValueLine("Batt_UL", Batteriedaten.Batt_UL.ToString());
                // The derived voltage is shown next to the raw Batt_UL; the unit suffixes here are
                // display-only, and the stored bytes stay unscaled.
                sb.AddKeyValueLine("Batt_UL_In_Millivolt", Batt_UL_In_Millivolt.ToString() + "mV");
                sb.AddKeyValueLine("Batt_Grad", Batteriedaten.Batt_Grad.ToString() + "°C");
                sb.AddKeyValueLine("Batt_Temp", Batteriedaten.Batt_Temp.ToString());
                sb.AddKeyValueLine("Batt_UL_Norm", Batteriedaten.Batt_UL_Norm.ToString());
                sb.AddKeyValueLine("Batt_Change_Date", Batteriedaten.Batt_Change_Date.ToString());
                sb.AddKeyValueLine("Batt_Change_Cycles", Batteriedaten.Batt_Change_Cycles.ToString());
                sb.AddKeyValueLine("Batt_Change_Energy", Batteriedaten.Batt_Change_Energy.ToString());
                sb.AddKeyValueLine("Batt_Management_Cycles", Batteriedaten.Batt_Management_Cycles.ToString());
                sb.AddKeyValueLine("Batt_WSRD", Batteriedaten.Batt_WSRD.ToString());

                sb.AddKeyValueLine("SFState", SFState.ToString());
                sb.AddKeyValueLine("RDState", RDState.ToString());

                // Mirrors the parse-time branch, so only the tail that goes with this revision is
                // printed.
                if (FirmwareversionRevision < RevisionOfBluetoothChange)
                {
                    sb.AddKeyValueLine("SS_Status", SS_Status.ToString());
                    sb.AddKeyValueLine("SS_DeviceTypSnr", SS_DeviceTypSnr.ToString());
                    sb.AddKeyValueLine("SS_DownloadCount", SS_DownloadCount.ToString());
                    sb.AddKeyValueLine("SS_Crypto", SS_Crypto.ToString());
                    sb.AddKeyValueLine("SS_Signature", SS_Signature.ToString());
                    sb.AddKeyValueLine("SS_Nonce", SS_Nonce.ToString());
                    sb.AddKeyValueLine("SS_FwVersion", SS_FwVersion.ToString());
                }
                else
                {
                    sb.AddKeyValueLine("BluetoothAddress", TypConvertierungen.ByteArrayToHexString(BluetoothAddress, false, '.'));
                    sb.AddKeyValueLine("EndDeviceConnectionState", EndDeviceConnectionState.ToString());
                    sb.AddKeyValueLine("ScanListUpdate", ScanListUpdate.ToString());
                    sb.AddKeyValueLine("FutureUse2", TypConvertierungen.ByteArrayToHexString(FutureUse2, false, '.'));
                }
            }

            return sb.ToString();
        }
    }
}
