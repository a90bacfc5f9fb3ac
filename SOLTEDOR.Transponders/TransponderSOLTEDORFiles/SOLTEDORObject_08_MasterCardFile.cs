/*
 * Holds a master card file as fixed-length fields and converts it to and from a binary stream. The
 * constructor takes the card's own Transponder from the caller and fills every other field with
 * zeros or zeroed arrays of the exact slot length. The array properties reject any value of
 * another length, so each field keeps the width its slot expects. BuildByteDataWithoutCrc writes
 * the fields in slot order. FillFromByteData reads them back in the same order through the same
 * properties and then calls the base class's FillFromByteData.
 */
using System;
using SOLTEDOR.Enums.Transponder;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Transponders.TransponderSOLTEDORFiles
{
    /// <summary>
    /// The numbers in the field names are byte offsets within the body. Assuming each of the two
    /// Transponder slots takes eight bytes (0–7 and 143–150), the arrays add 286 bytes and the
    /// single bytes 16, which gives 302 fixed bytes plus 16 for the transponders. That makes 318
    /// bytes, matching the last name, Byte317.
    /// </summary>
    public class SOLTEDORObject_08_MasterCardFile : TransponderFileWithChecksum
    {
        /// <summary>
        /// This is the card's own transponder. It is filled in place on read rather than replaced,
        /// so the instance given to the constructor is the one that receives the data.
        /// </summary>
        private Transponder Byte00_to_Byte07_FileTransponder;

        private byte[] Byte08_to_Byte11_ObjectID;// 4 Byte

        private byte[] Byte12_to_Byte43_KEY_SM_PUB;// 32 Byte

        private byte[] Byte44_to_Byte75_KEY_SM_PRV;// 32 Byte

        private byte[] Byte76_to_Byte99_KEY_MF_R_MK;// 24 Byte

        private byte[] Byte100_to_Byte115_KEY_TAG_OBJ_RW;// 16 Byte

        private byte[] Byte116_to_Byte139_KEY_MF_R_HDAC;// 24 Byte

        private byte[] Byte140_to_Byte141_TTransponderSearchProg;// 2 Byte

        private byte Byte142_ReplacementMasterCrad;

        /// <summary>
        /// FillFromByteData reads into this existing object instead of assigning a new one, so it
        /// must already hold an instance before any read.
        /// </summary>
        private Transponder Byte143_to_Byte150_ReplacementTransponder;

        private byte Byte151_MIF_DESFIRE_CRYPT;

        private byte[] Byte152_to_Byte175_KEY_MF_R_UID;// 24 Byte

        private byte[] Byte176_to_Byte199_KEY_MF_R_EV;// 24 Byte

        private byte[] Byte200_to_Byte223_KEY_MF_W_HDEV;// 24 Byte

        private byte[] Byte224_to_Byte247_KEY_MF_W_AC;// 24 Byte

        private byte[] Byte248_to_Byte271_KEY_MF_AMK_OBJ;// 24 Byte

        private byte[] Byte272_to_Byte275_SS_IP;// 4 Byte

        private byte[] Byte276_to_Byte277_SS_Port;// 2 Byte

        private byte[] Byte278_to_Byte279_DEV_Port;// 2 Byte

        private byte[] Byte280_to_Byte303_SS_NAME;// 24 Byte

        /// <summary>
        /// Fourteen reserved bytes fill offsets 304–317. They are written and read like any other
        /// field, so whatever a read finds there is kept and written back unchanged.
        /// </summary>
        private byte Byte304_FutureUse_byte_1;

        private byte Byte305_FutureUse_byte_2;

        private byte Byte306_FutureUse_byte_3;

        private byte Byte307_FutureUse_byte_4;

        private byte Byte308_FutureUse_byte_5;

        private byte Byte309_FutureUse_byte_6;

        private byte Byte310_FutureUse_byte_7;

        private byte Byte311_FutureUse_byte_8;

        private byte Byte312_FutureUse_byte_9;

        private byte Byte313_FutureUse_byte_10;

        private byte Byte314_FutureUse_byte_11;

        private byte Byte315_FutureUse_byte_12;

        private byte Byte316_FutureUse_byte_13;

        private byte Byte317_FutureUse_byte_14;

        /// <summary>
        /// Every array is allocated at its exact slot length, so BuildByteDataWithoutCrc can run
        /// straight after construction and write a full-size body of zeros. The transponder
        /// argument is stored by reference as given.
        /// </summary>
        public SOLTEDORObject_08_MasterCardFile(Transponder transponder)
        {
            this.FileTransonder = transponder;

            this.ObjectID = new Byte[4];

            this.KEY_SM_PUB = new Byte[32];

            this.KEY_SM_PRV = new Byte[32];

            this.KEY_MF_R_MK = new Byte[24];

            this.KEY_TAG_OBJ_RW = new Byte[16];

            this.KEY_MF_R_HDAC = new Byte[24];

            this.TTransponderSearchProg = new Byte[2];

            this.ReplacementMasterCrad = 0x00;

            // The replacement slot starts as a first-generation transponder with a seven-byte zero
            // array. FillFromByteData needs this instance to exist, because it fills it in place.
            this.ReplacementTransponder = new Transponder(TransponderTypeIdentifier.BAP_FIRST_GENERATION, new byte[7]);

            this.MIF_DESFIRE_CRYPT = 0x00;

            this.KEY_MF_R_UID = new Byte[24];

            this.KEY_MF_R_EV = new Byte[24];

            this.KEY_MF_W_HDEV = new Byte[24];

            this.KEY_MF_W_AC = new Byte[24];

            this.KEY_MF_AMK_OBJ = new Byte[24];

            this.SS_IP = new Byte[4];

            this.SS_Port = new Byte[2];

            this.DEV_Port = new Byte[2];

            this.SS_NAME = new Byte[24];

            this.FutureUse_byte_1 = 0x00;

            this.FutureUse_byte_2 = 0x00;

            this.FutureUse_byte_3 = 0x00;

            this.FutureUse_byte_4 = 0x00;

            this.FutureUse_byte_5 = 0x00;

            this.FutureUse_byte_6 = 0x00;

            this.FutureUse_byte_7 = 0x00;

            this.FutureUse_byte_8 = 0x00;

            this.FutureUse_byte_9 = 0x00;

            this.FutureUse_byte_10 = 0x00;

            this.FutureUse_byte_11 = 0x00;

            this.FutureUse_byte_12 = 0x00;

            this.FutureUse_byte_13 = 0x00;

            this.FutureUse_byte_14 = 0x00;
        }

        /// <summary>
        /// There is no null check here, unlike the array properties. A null card transponder makes
        /// both BuildByteDataWithoutCrc and FillFromByteData throw when they call into it.
        /// </summary>
        public Transponder FileTransonder
        {
            get { return Byte00_to_Byte07_FileTransponder; }
            set { Byte00_to_Byte07_FileTransponder = value; }
        }

        /// <summary>
        /// The getter returns the stored array itself, and the setter keeps the caller's array
        /// without copying it. Changing either array afterwards changes what this file writes.
        /// </summary>
        public Byte[] ObjectID
        {
            get { return Byte08_to_Byte11_ObjectID; }
            set
            {
                // A wrong length throws ArgumentOutOfRangeException and leaves the previous array
                // in place. A null value fails earlier, with NullReferenceException on
                // value.Length.
                if (value.Length != 0x04)
	                throw new ArgumentOutOfRangeException("value", "ObjectID length must by 4 not " + value.Length);

                Byte08_to_Byte11_ObjectID = value;
            }
        }

        public Byte[] KEY_SM_PUB
        {
            get { return Byte12_to_Byte43_KEY_SM_PUB; }
            set
            {
                // 0x20 is 32, the width of offsets 12–43. KEY_SM_PRV uses the same check for
                // offsets 44–75.
                if (value.Length != 0x20)
                    throw new ArgumentOutOfRangeException("value", "KEY_SM_PUB length must by 32 not " + value.Length);

                Byte12_to_Byte43_KEY_SM_PUB = value;
            }
        }

        public Byte[] KEY_SM_PRV
        {
            get { return Byte44_to_Byte75_KEY_SM_PRV; }
            set
            {
                if (value.Length != 0x20)
                    throw new ArgumentOutOfRangeException("value", "KEY_SM_PRV length must by 32 not " + value.Length);

                Byte44_to_Byte75_KEY_SM_PRV = value;
            }
        }

        public Byte[] KEY_MF_R_MK
        {
            get { return Byte76_to_Byte99_KEY_MF_R_MK; }
            set
            {
                // 0x18 is 24. The same check guards every 24-byte slot: seven key fields and
                // SS_NAME.
                if (value.Length != 0x18)
                    throw new ArgumentOutOfRangeException("value", "KEY_MF_R_MK length must by 24 not " + value.Length);

                Byte76_to_Byte99_KEY_MF_R_MK = value;
            }
        }

        public Byte[] KEY_TAG_OBJ_RW
        {
            get { return Byte100_to_Byte115_KEY_TAG_OBJ_RW; }
            set
            {
                // 0x10 is 16, the only 16-byte slot in this layout (offsets 100–115).
                if (value.Length != 0x10)
                    throw new ArgumentOutOfRangeException("value",
                        "KEY_TAG_OBJ_RW length must by 16 not " + value.Length);

                Byte100_to_Byte115_KEY_TAG_OBJ_RW = value;
            }
        }

        public Byte[] KEY_MF_R_HDAC
        {
            get { return Byte116_to_Byte139_KEY_MF_R_HDAC; }
            set
            {
                if (value.Length != 0x18)
                    throw new ArgumentOutOfRangeException("value",
                        "KEY_MF_R_HDAC length must by 24 not " + value.Length);

                Byte116_to_Byte139_KEY_MF_R_HDAC = value;
            }
        }

        public Byte[] TTransponderSearchProg
        {
            get { return Byte140_to_Byte141_TTransponderSearchProg; }
            set
            {
                // Two bytes cover offsets 140–141. SS_Port and DEV_Port use the same two-byte
                // rule.
                if (value.Length != 0x02)
                    throw new ArgumentOutOfRangeException("value",
                        "TTransponderSearchProg length must by 2 not " + value.Length);

                Byte140_to_Byte141_TTransponderSearchProg = value;
            }
        }

        /// <summary>
        /// Single-byte fields accept any value from 0 to 255, so their setters need no check.
        /// </summary>
        public Byte ReplacementMasterCrad
        {
            get { return Byte142_ReplacementMasterCrad; }
            set { Byte142_ReplacementMasterCrad = value; }
        }

        /// <summary>
        /// Assigning a new Transponder replaces the instance that FillFromByteData will read into.
        /// A null value makes both serialization methods throw.
        /// </summary>
        public Transponder ReplacementTransponder
        {
            get { return Byte143_to_Byte150_ReplacementTransponder; }
            set { Byte143_to_Byte150_ReplacementTransponder = value; }
        }

        public Byte MIF_DESFIRE_CRYPT
        {
            get { return Byte151_MIF_DESFIRE_CRYPT; }
            set { Byte151_MIF_DESFIRE_CRYPT = value; }
        }

        public Byte[] KEY_MF_R_UID
        {
            get { return Byte152_to_Byte175_KEY_MF_R_UID; }
            set
            {
                if (value.Length != 0x18)
                    throw new ArgumentOutOfRangeException("value",
                        "KEY_MF_R_UID length must by 24 not " + value.Length);

                Byte152_to_Byte175_KEY_MF_R_UID = value;
            }
        }

        public Byte[] KEY_MF_R_EV
        {
            get { return Byte176_to_Byte199_KEY_MF_R_EV; }
            set
            {
                if (value.Length != 0x18)
                    throw new ArgumentOutOfRangeException("value",
                        "KEY_MF_R_EV length must by 24 not " + value.Length);

                Byte176_to_Byte199_KEY_MF_R_EV = value;
            }
        }

        public Byte[] KEY_MF_W_HDEV
        {
            get { return Byte200_to_Byte223_KEY_MF_W_HDEV; }
            set
            {
                if (value.Length != 0x18)
                    throw new ArgumentOutOfRangeException("value",
                        "KEY_MF_W_HDEV length must by 24 not " + value.Length);

                Byte200_to_Byte223_KEY_MF_W_HDEV = value;
            }
        }

        public Byte[] KEY_MF_W_AC
        {
            get { return Byte224_to_Byte247_KEY_MF_W_AC; }
            set
            {
                if (value.Length != 0x18)
                    throw new ArgumentOutOfRangeException("value",
                        "KEY_MF_W_AC length must by 24 not " + value.Length);

                Byte224_to_Byte247_KEY_MF_W_AC = value;
            }
        }

        public Byte[] KEY_MF_AMK_OBJ
        {
            get { return Byte248_to_Byte271_KEY_MF_AMK_OBJ; }
            set
            {
                if (value.Length != 0x18)
                    throw new ArgumentOutOfRangeException("value",
                        "KEY_MF_AMK_OBJ length must by 24 not " + value.Length);

                Byte248_to_Byte271_KEY_MF_AMK_OBJ = value;
            }
        }

        public Byte[] SS_IP
        {
            get { return Byte272_to_Byte275_SS_IP; }
            set
            {
                // Four bytes cover offsets 272–275. The setter checks only the length, not the
                // content.
                if (value.Length != 0x04)
                    throw new ArgumentOutOfRangeException("value", "SS_IP length must by 4 not " + value.Length);

                Byte272_to_Byte275_SS_IP = value;
            }
        }

        public Byte[] SS_Port
        {
            get { return Byte276_to_Byte277_SS_Port; }
            set
            {
                if (value.Length != 0x02)
                    throw new ArgumentOutOfRangeException("value", "SS_Port length must by 2 not " + value.Length);

                Byte276_to_Byte277_SS_Port = value;
            }
        }

        public Byte[] DEV_Port
        {
            get { return Byte278_to_Byte279_DEV_Port; }
            set
            {
                if (value.Length != 0x02)
                    throw new ArgumentOutOfRangeException("value", "DEV_Port length must by 2 not " + value.Length);

                Byte278_to_Byte279_DEV_Port = value;
            }
        }

        public Byte[] SS_NAME
        {
            get { return Byte280_to_Byte303_SS_NAME; }
            set
            {
                // The setter does not pad or trim, so shorter content must be padded to exactly 24
                // bytes by the caller before assignment.
                if (value.Length != 0x18)
                    throw new ArgumentOutOfRangeException("value", "SS_NAME length must by 24 not " + value.Length);

                Byte280_to_Byte303_SS_NAME = value;
            }
        }

        public Byte FutureUse_byte_1
        {
            get { return Byte304_FutureUse_byte_1; }
            set { Byte304_FutureUse_byte_1 = value; }
        }

        public Byte FutureUse_byte_2
        {
            get { return Byte305_FutureUse_byte_2; }
            set { Byte305_FutureUse_byte_2 = value; }
        }

        public Byte FutureUse_byte_3
        {
            get { return Byte306_FutureUse_byte_3; }
            set { Byte306_FutureUse_byte_3 = value; }
        }

        public Byte FutureUse_byte_4
        {
            get { return Byte307_FutureUse_byte_4; }
            set { Byte307_FutureUse_byte_4 = value; }
        }

        public Byte FutureUse_byte_5
        {
            get { return Byte308_FutureUse_byte_5; }
            set { Byte308_FutureUse_byte_5 = value; }
        }

        public Byte FutureUse_byte_6
        {
            get { return Byte309_FutureUse_byte_6; }
            set { Byte309_FutureUse_byte_6 = value; }
        }

        public Byte FutureUse_byte_7
        {
            get { return Byte310_FutureUse_byte_7; }
            set { Byte310_FutureUse_byte_7 = value; }
        }

        public Byte FutureUse_byte_8
        {
            get { return Byte311_FutureUse_byte_8; }
            set { Byte311_FutureUse_byte_8 = value; }
        }

        public Byte FutureUse_byte_9
        {
            get { return Byte312_FutureUse_byte_9; }
            set { Byte312_FutureUse_byte_9 = value; }
        }

        public Byte FutureUse_byte_10
        {
            get { return Byte313_FutureUse_byte_10; }
            set { Byte313_FutureUse_byte_10 = value; }
        }

        public Byte FutureUse_byte_11
        {
            get { return Byte314_FutureUse_byte_11; }
            set { Byte314_FutureUse_byte_11 = value; }
        }

        public Byte FutureUse_byte_12
        {
            get { return Byte315_FutureUse_byte_12; }
            set { Byte315_FutureUse_byte_12 = value; }
        }

        public Byte FutureUse_byte_13
        {
            get { return Byte316_FutureUse_byte_13; }
            set { Byte316_FutureUse_byte_13 = value; }
        }

        public Byte FutureUse_byte_14
        {
            get { return Byte317_FutureUse_byte_14; }
            set { Byte317_FutureUse_byte_14 = value; }
        }

        #region new IHelpFunctions Member

        /// <summary>
        /// Writes the body in offset order, starting with the card transponder at offset 0. The
        /// order must match FillFromByteData field for field. For example, swapping KEY_SM_PUB (32
        /// bytes) with KEY_MF_R_MK (24 bytes) here would shift every later field by 8 bytes when
        /// read back.
        /// </summary>
        public override void BuildByteDataWithoutCrc(SoltedorBinaryWriter writer)
        {
            // The transponder writes its own bytes. The offsets in the field names assume it
            // writes eight, so ObjectID lands at offset 8.
            FileTransonder.BuildByteData(writer);

            writer.Write(ObjectID);
            writer.Write(KEY_SM_PUB);
            writer.Write(KEY_SM_PRV);
            writer.Write(KEY_MF_R_MK);
            writer.Write(KEY_TAG_OBJ_RW);
            writer.Write(KEY_MF_R_HDAC);
            writer.Write(TTransponderSearchProg);
            writer.Write(ReplacementMasterCrad);
            // Placed between ReplacementMasterCrad at offset 142 and MIF_DESFIRE_CRYPT at offset
            // 151, so it must write the eight bytes 143–150 for later offsets to hold.
            ReplacementTransponder.BuildByteData(writer);
            writer.Write(MIF_DESFIRE_CRYPT);
            writer.Write(KEY_MF_R_UID);
            writer.Write(KEY_MF_R_EV);
            writer.Write(KEY_MF_W_HDEV);
            writer.Write(KEY_MF_W_AC);
            writer.Write(KEY_MF_AMK_OBJ);
            writer.Write(SS_IP);
            writer.Write(SS_Port);
            writer.Write(DEV_Port);
            writer.Write(SS_NAME);
            // The reserved bytes are written one by one, in ascending order, to offsets 304–317.
            writer.Write(FutureUse_byte_1);
            writer.Write(FutureUse_byte_2);
            writer.Write(FutureUse_byte_3);
            writer.Write(FutureUse_byte_4);
            writer.Write(FutureUse_byte_5);
            writer.Write(FutureUse_byte_6);
            writer.Write(FutureUse_byte_7);
            writer.Write(FutureUse_byte_8);
            writer.Write(FutureUse_byte_9);
            writer.Write(FutureUse_byte_10);
            writer.Write(FutureUse_byte_11);
            writer.Write(FutureUse_byte_12);
            writer.Write(FutureUse_byte_13);
            writer.Write(FutureUse_byte_14);
        }

        /// <summary>
        /// Reads each field through its property, so a short read is caught by the length checks.
        /// If ReadBytes(32) returned only 20 bytes for KEY_SM_PUB, the setter would throw
        /// ArgumentOutOfRangeException with a message ending in "not 20". ObjectID would already
        /// hold new data, while every later field would keep its previous value.
        /// </summary>
        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            // Fills the existing card transponder in place, so the object passed to the
            // constructor receives the data read from the stream.
            FileTransonder.FillFromByteData(reader);

            ObjectID = reader.ReadBytes(4);
            KEY_SM_PUB = reader.ReadBytes(32);
            KEY_SM_PRV = reader.ReadBytes(32);
            KEY_MF_R_MK = reader.ReadBytes(24);
            KEY_TAG_OBJ_RW = reader.ReadBytes(16);
            KEY_MF_R_HDAC = reader.ReadBytes(24);
            TTransponderSearchProg = reader.ReadBytes(2);
            ReplacementMasterCrad = reader.ReadByte();
            // Reads into the instance created in the constructor, or into whatever was last
            // assigned to ReplacementTransponder.
            ReplacementTransponder.FillFromByteData(reader);
            MIF_DESFIRE_CRYPT = reader.ReadByte();
            KEY_MF_R_UID = reader.ReadBytes(24);
            KEY_MF_R_EV = reader.ReadBytes(24);
            KEY_MF_W_HDEV = reader.ReadBytes(24);
            KEY_MF_W_AC = reader.ReadBytes(24);
            KEY_MF_AMK_OBJ = reader.ReadBytes(24);
            SS_IP = reader.ReadBytes(4);
            SS_Port = reader.ReadBytes(2);
            DEV_Port = reader.ReadBytes(2);
            SS_NAME = reader.ReadBytes(24);
            FutureUse_byte_1 = reader.ReadByte();
            FutureUse_byte_2 = reader.ReadByte();
            FutureUse_byte_3 = reader.ReadByte();
            FutureUse_byte_4 = reader.ReadByte();
            FutureUse_byte_5 = reader.ReadByte();
            FutureUse_byte_6 = reader.ReadByte();
            FutureUse_byte_7 = reader.ReadByte();
            FutureUse_byte_8 = reader.ReadByte();
            FutureUse_byte_9 = reader.ReadByte();
            FutureUse_byte_10 = reader.ReadByte();
            FutureUse_byte_11 = reader.ReadByte();
            FutureUse_byte_12 = reader.ReadByte();
            FutureUse_byte_13 = reader.ReadByte();
            FutureUse_byte_14 = reader.ReadByte();

            // Called only after every body field, up to FutureUse_byte_14, has been consumed, so
            // the base class reads from the position directly after the body.
            base.FillFromByteData(reader);
        }

        #endregion
    }
}
