/*
 * Holds the RFNM I/O settings in the 2.6 layout and converts them to and from a dialog's byte
 * payload. BuildByteData and FillFromByteData walk the same fixed order: first the input and
 * output block, then three 4-byte event alarm arrays, then eight device addresses, then five
 * 32-bit timing values. FillFromByteData hands the first block to FillWithSpsConfiguration, which
 * can also be called on its own with a plain BinaryReader. The constructor sizes every array, and
 * the read and write loops take their counts from those arrays, so the layout holds only while the
 * lengths stay 8, 4 and 8.
 */
using System.IO;
using System.Linq;
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools.Binary;

using IoConfigInputFunction = SOLTEDOR.Enums.Sps.IoConfigInputFunction;
using IoConfigInputCharacteristic = SOLTEDOR.Enums.Sps.IoConfigInputCharacteristic;

namespace SOLTEDOR.Dialogs.Mifare
{
    public class RfnmIoDataset_2_6 : SoltedorDataset
    {
        public IoConfigInputFunction Input1Function { get; set; }
        public byte Input1SwitchDevice { get; set; }
        /// <summary>
        /// Eight entries, one byte each on the wire. The read loop fills exactly as many bytes as
        /// this array is long, so replacing it with an array of another length shifts every later
        /// field.
        /// </summary>
        public IoConfigInputCharacteristic[] InputSwitchingCharacteristic { get; set; }
        public IoConfigInputFunction Input2Function { get; set; }
        public byte Input2SwitchDevice { get; set; }

        public byte OutputSwitchFunction { get; set; }
        public byte OutputSwitchTime { get; set; }

        public byte DoorOpenTime { get; set; }

        /// <summary>
        /// These three arrays are written as they stand but read back as exactly 4 bytes each, so
        /// they must stay 4 bytes long for a written payload to parse the same way.
        /// </summary>
        public byte[] EventAlarmCodes { get; set; }
        public byte[] EventAlarmInfo { get; set; }
        public byte[] EventAlarmTime { get; set; }

        public SoltedorAddress[] DeviceTypSnr { get; set; }

        /// <summary>
        /// Abstand ZWischen zwei alive frames in ms
        /// </summary>
        public uint AliveDiffTime { get; set; }
        public uint AliveDiffTimeInSeconds 
        { 
            // Integer division by 1024 truncates: 5120 gives 5, and 5000 gives 4.
            get { return AliveDiffTime / 1024; }
            // Setting 3 stores 3072; for values above 4194303 the product no longer fits in a
            // uint.
            set { AliveDiffTime = value * 1024; }
        }

        /// <summary>
        /// Offsetzeit nachdem ein alive frame gesendet wird, solange ist das RFNM aktiv aauf dem Mifare (z.B. 200ms)
        /// </summary>
        public uint AliveOffsetTime { get; set; }

        /// <summary>
        /// Zeit in ms, die das WuP Device maximal wach bleibt, wenn
        /// es durch den eigenen Timer aufgeweckt wird. Frame für die
        /// Beantwortung eines beantragten Alive-Frames zählt für
        /// diesen Timer NICHT mit.
        /// </summary>
        public uint WakeTimeAutoAlive { get; set; }

        public uint WakeTimeWakeupCard { get; set; }
        public uint WakeTimeWOR { get; set; }

        public RfnmIoDataset_2_6()
            : base()
        {
            Input1Function = IoConfigInputFunction.NO_FUNCTION;
            Input1SwitchDevice = 0x00;
            InputSwitchingCharacteristic = new IoConfigInputCharacteristic[8];
            InputSwitchingCharacteristic[0] = IoConfigInputCharacteristic.NO_FUNCTION;
            InputSwitchingCharacteristic[1] = IoConfigInputCharacteristic.NO_FUNCTION;
            for (int i = 2; i < InputSwitchingCharacteristic.Length; i++)
                InputSwitchingCharacteristic[i] = IoConfigInputCharacteristic.NO_FUNCTION;
            Input2Function = IoConfigInputFunction.NO_FUNCTION;
            Input2SwitchDevice = 0x00;

            EventAlarmCodes = new byte[4];
            EventAlarmInfo = new byte[4];
            EventAlarmTime = new byte[4];

            // One address instance per slot, so changing one entry in place changes only that one.
            DeviceTypSnr = Enumerable.Range(0, 8).Select(i => new SoltedorAddress()).ToArray();
        }

        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            writer.Write((byte)Input1Function);
            writer.Write(Input1SwitchDevice);
            for (int i = 0; i < InputSwitchingCharacteristic.Length; i++)
                writer.Write((byte)InputSwitchingCharacteristic[i]);
            writer.Write((byte)Input2Function);
            writer.Write(Input2SwitchDevice);
            writer.Write(OutputSwitchFunction);
            writer.Write(OutputSwitchTime);
            writer.Write(DoorOpenTime);
            writer.Write(EventAlarmCodes);
            writer.Write(EventAlarmInfo);
            writer.Write(EventAlarmTime);
            foreach (var snr in DeviceTypSnr)
                snr.BuildByteData(writer);
            // The five timing values close the payload in this order, and FillFromByteData reads
            // them back as unsigned 32-bit values in the same order.
            writer.Write(AliveDiffTime);
            writer.Write(AliveOffsetTime);
            writer.Write(WakeTimeAutoAlive);
            writer.Write(WakeTimeWakeupCard);
            writer.Write(WakeTimeWOR);
        }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            // Must run first, because it consumes the 15 leading bytes that come before the alarm
            // arrays: two function and switch-device pairs, eight characteristics, output
            // function, output time and door open time.
            FillWithSpsConfiguration(reader);
            EventAlarmCodes = reader.ReadBytes(4);
            EventAlarmInfo = reader.ReadBytes(4);
            EventAlarmTime = reader.ReadBytes(4);
            for (int i = 0; i < DeviceTypSnr.Length; i++)
                DeviceTypSnr[i] = reader.ReadObject(new SoltedorAddress()) as SoltedorAddress;
            AliveDiffTime = reader.ReadUInt32();
            AliveOffsetTime = reader.ReadUInt32();
            WakeTimeAutoAlive = reader.ReadUInt32();
            WakeTimeWakeupCard = reader.ReadUInt32();
            WakeTimeWOR = reader.ReadUInt32();
        }

        /// <summary>
        /// Reads single bytes only. The enum casts keep byte values that match no named member
        /// unchanged, without any check.
        /// </summary>
        public void FillWithSpsConfiguration(BinaryReader reader)
        {
            Input1Function = (IoConfigInputFunction)reader.ReadByte();
            Input1SwitchDevice = reader.ReadByte();
            for (int i = 0; i < InputSwitchingCharacteristic.Length; i++)
                InputSwitchingCharacteristic[i] = (IoConfigInputCharacteristic)reader.ReadByte();
            Input2Function = (IoConfigInputFunction)reader.ReadByte();
            Input2SwitchDevice = reader.ReadByte();

            OutputSwitchFunction = reader.ReadByte();
            OutputSwitchTime = reader.ReadByte();

            DoorOpenTime = reader.ReadByte();
        }
    }
}
