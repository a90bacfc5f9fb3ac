/*
 * Holds an I/O configuration in a fixed order. It covers two inputs, each with function, switch
 * device and characteristic, plus output settings, door open time, three 4-byte event arrays, 8
 * device addresses and the alive timing. FillFromByteData also reads three wake times when bytes
 * remain after the alive values, but BuildByteData does not write them. The constructor sizes the
 * arrays, so a fresh instance can be written at once.
 */
using System.Linq;
using SOLTEDOR.Enums.Sps;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs
{
    public class RfnmIoDataset : SoltedorDataset
    {
        public IoConfigInputFunction Input1Function { get; set; }
        public byte Input1SwitchDevice { get; set; }
        public IoConfigInputCharacteristic Input1SwitchingCharacteristic { get; set; }
        
        
        public IoConfigInputFunction Input2Function { get; set; }
        public byte Input2SwitchDevice { get; set; }
        public IoConfigInputCharacteristic Input2SwitchingCharacteristic { get; set; }

        public byte OutputSwitchWhenWhy { get; set; }
        public byte OutputSwitchingCharacteristic { get; set; }
        public byte OutputSwitchTime { get; set; }

        public byte DoorOpenTime { get; set; }

        public byte[] EventAlarmCodes { get; set; }
        public byte[] EventAlarmInfo { get; set; }
        public byte[] EventAlarmTime { get; set; }

        public SoltedorAddress[] DeviceTypSnr { get; set; }

        /// <summary>
        /// Raw value in 1/1024-second units: 5 seconds is stored as 5120, and the getter truncates,
        /// so 5119 reads as 4 seconds. Setting more than 4,194,303 seconds wraps past the uint
        /// range.
        /// </summary>
        public uint AliveDiffTime { get; set; }
        public uint AliveDiffTimeInSeconds
        {
            get
            {
                return AliveDiffTime / 1024;
            }
            set
            {
                AliveDiffTime = value * 1024;
            }
        }
        public uint AliveOffsetTime { get; set; }

        public uint WakeTimeAutoAliveInMs { get; set; }

        public uint WakeTimeWakeupCardInMs { get; set; }

        public uint WakeTimeWORInMs { get; set; }

        public RfnmIoDataset()
        {
            EventAlarmCodes = new byte[4];
            EventAlarmInfo = new byte[4];
            EventAlarmTime = new byte[4];
            // Eight distinct SoltedorAddress objects, since Select creates a new one per index;
            // FillFromByteData replaces these 8 slots.
            DeviceTypSnr = Enumerable.Range(0, 8).Select(i => new SoltedorAddress()).ToArray();
            this.Input1SwitchingCharacteristic = IoConfigInputCharacteristic.NormallyOpen;
            this.Input2SwitchingCharacteristic = IoConfigInputCharacteristic.NormallyOpen;
        }

        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            writer.Write((byte)this.Input1Function);
            writer.Write(this.Input1SwitchDevice);
            writer.Write((byte)this.Input1SwitchingCharacteristic);

            writer.Write((byte)this.Input2Function);
            writer.Write(this.Input2SwitchDevice);
            writer.Write((byte)this.Input2SwitchingCharacteristic);

            writer.Write(this.OutputSwitchWhenWhy);
            writer.Write(this.OutputSwitchingCharacteristic);
            writer.Write(this.OutputSwitchTime);

            writer.Write(this.DoorOpenTime);

            // Written as they are, while FillFromByteData reads 4 bytes for each, so these arrays
            // must stay 4 long.
            writer.Write(this.EventAlarmCodes);
            writer.Write(this.EventAlarmInfo);
            writer.Write(this.EventAlarmTime);

            // Writes as many addresses as the array holds, while the reader always expects 8.
            foreach (SoltedorAddress address in this.DeviceTypSnr)
            {
                address.BuildByteData(writer);
            }
            // The two alive values close the written record; the wake times are not written.
            writer.Write(this.AliveDiffTime);
            writer.Write(this.AliveOffsetTime);
        }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            Input1Function = (IoConfigInputFunction)reader.ReadByte();
            Input1SwitchDevice = reader.ReadByte();
            Input1SwitchingCharacteristic = (IoConfigInputCharacteristic)reader.ReadByte();

            Input2Function = (IoConfigInputFunction)reader.ReadByte();
            Input2SwitchDevice = reader.ReadByte();
            Input2SwitchingCharacteristic = (IoConfigInputCharacteristic)reader.ReadByte();

            OutputSwitchWhenWhy = reader.ReadByte();
            OutputSwitchingCharacteristic = reader.ReadByte();
            OutputSwitchTime = reader.ReadByte();

            DoorOpenTime = reader.ReadByte();

            EventAlarmCodes = reader.ReadBytes(4);
            EventAlarmInfo = reader.ReadBytes(4);
            EventAlarmTime = reader.ReadBytes(4);

            // Fills slots 0 to 7 in place, so DeviceTypSnr needs at least 8 entries, as the
            // constructor provides.
            for (int i = 0; i < 8; i++)
            {
                // Each address is 5 bytes, type and serial, as BuildByteData writes it.
                DeviceTypSnr[i] = reader.ReadObject(new SoltedorAddress()) as SoltedorAddress;
            }

            AliveDiffTime = reader.ReadUInt32();
            AliveOffsetTime = reader.ReadUInt32();

            // The wake times are optional: a shorter reply leaves them at their earlier values,
            // which are 0 on a new instance.
            if (!reader.IsAtEnd())
            {
                WakeTimeAutoAliveInMs = reader.ReadUInt32();
                WakeTimeWakeupCardInMs = reader.ReadUInt32();
                WakeTimeWORInMs = reader.ReadUInt32();
            }
        }
    }
}
