/*
 * Models the fixed-layout header record, with each field kept in a private backing field named
 * after its byte offsets. Public properties expose the fields, and several of them check array
 * length or type range. The constructor builds a default header for a given object ID and
 * transponder. BuildByteDataWithoutCrc writes the fields in offset order, and FillFromByteData
 * reads them back in that same order before handing the reader to the base class. The Header_Info
 * byte is also split into bit-level properties for header type, version and lock flag.
 */
using System;


using System.Collections;

using SOLTEDOR.HelpFunctions.Tools;
using SOLTEDOR.HelpFunctions.Tools.Binary;
using SOLTEDOR.Enums.Transponder;

namespace SOLTEDOR.Transponders.TransponderSOLTEDORFiles
{
    public class SOLTEDOR_00_HeaderFile : TransponderFileWithChecksum
    {

        #region Vars

        /// <summary>
        /// Länge dieser Datei.
        /// <param name="Header_Length" ArrayIndexStart="0">Länge dieser Datei</param>
        /// </summary>
        private byte Byte00_Header_Length;

        /// <summary>
        /// Informationsbyte des SOLTEDOR Header. 
        /// <param name="Header_Info" ArrayIndexStart="1">Informationsbyte des SOLTEDOR Header. </param>
        /// </summary>
        private byte Byte01_Header_Info;

        /// <summary>
        /// Eindeutige Inhaber ID
        /// <param name="ObjectID" CreateArray="4;" ArrayIndexStart="2;"  >Eindeutige Inhaber ID</param>
        /// </summary>
        private byte[] Byte02_to_Byte05_ObjectID;

        /// <summary>
        /// Byte für Reserve
        /// <param name="FutureUse_byte_1" ArrayIndexStart="6">Byte für Reserve</param>
        /// </summary>
        private byte Byte06_FutureUse_byte_1;

        /// <summary>
        /// Kartenfunktionstype
        /// <param name="Card_Function_Type" ArrayIndexStart="7">Kartenfunktionstype</param>
        /// </summary>
        private byte Byte07_Card_Function_Type;

        /// <summary>
        /// Transponder der SOLTEDOR Datei
        /// <param name="FileTransponder" ArrayIndexStart="8;15;">Transponder der SOLTEDOR Datei</param>
        /// </summary>
        private Transponder Byte08_to_Byte15_FileTransponder;

        /// <summary>
        /// Nummerfeld
        /// <param name="TransponderText" CreateArray="16;" ArrayIndexStart="16;31;"  >Nummerfeld</param>
        /// </summary>
        private byte[] Byte16_to_Byte31_TransponderText;

        /// <summary>
        /// Informationsfeld über Transpondererstellung
        /// <param name="TransponderManifectorInfo" ArrayIndexStart="32">Informationsfeld über Transpondererstellung</param>
        /// </summary>
        private byte Byte32_TransponderManifectorInfo;

        /// <summary>
        /// Transponderinformationsfeld Typenkennung
        /// <param name="ManifectorTransponderTypeIdentifier" ArrayIndexStart="33">Transponderinformationsfeld Typenkennung</param>
        /// </summary>
        private byte Byte33_T_MFTY;

        /// <summary>
        /// Transponder Seriennummerinformationsfeld
        /// <param name="ManifectorTransponderSerialNumber" CreateArray="3;" ArrayIndexStart="34;36;"  >Transponder Seriennummerinformationsfeld</param>
        /// </summary>
        private byte[] Byte34_to_Byte36_T_MFSNR;

        /// <summary>
        /// Anzeigeinfo für Transpondertext
        /// <param name="TransponderText_ViewInfo" ArrayIndexStart="37">Anzeigeinfo für Transpondertext</param>
        /// </summary>
        private byte Byte37_T_TEXT_INF;

        /// <summary>
        /// Anzeigeinfo für Transponderinfo
        /// <param name="ManifectorInfo_ViewInfo" ArrayIndexStart="38">Anzeigeinfo für Transponderinfo</param>
        /// </summary>
        private byte Byte38_T_MF_INF;

        /// <summary>
        /// Materialnummerinformation Transponderco
        /// <param name="Transponder_MAT_NR" CreateArray="2;" ArrayIndexStart="39;40;"  >Materialnummerinformation Transponderco</param>
        /// </summary>
        private byte[] Byte39_to_Byte40_T_CO_MAT_NR;

        /// <summary>
        /// Byte für Reserve
        /// <param name="FutureUse_byte_2" ArrayIndexStart="41">Byte für Reserve</param>
        /// </summary>
        private byte Byte41_FutureUse_byte_2;

        /// <summary>
        /// Byte für Reserve
        /// <param name="FutureUse_byte_3" ArrayIndexStart="42">Byte für Reserve</param>
        /// </summary>
        private byte Byte42_FutureUse_byte_3;

        /// <summary>
        /// Byte für Reserve
        /// <param name="FutureUse_byte_4" ArrayIndexStart="43">Byte für Reserve</param>
        /// </summary>
        private byte Byte43_FutureUse_byte_4;

        /// <summary>
        /// Byte für Reserve
        /// <param name="FutureUse_byte_5" ArrayIndexStart="44">Byte für Reserve</param>
        /// </summary>
        private byte Byte44_FutureUse_byte_5;

        /// <summary>
        /// Byte für Reserve
        /// <param name="FutureUse_byte_6" ArrayIndexStart="45">Byte für Reserve</param>
        /// </summary>
        private byte Byte45_FutureUse_byte_6;

        #endregion

        #region Constructor

        public SOLTEDOR_00_HeaderFile(byte[] objectID, Transponder transponder)
        {
            // This is a fixed value and is not worked out from the fields that follow.
            this.Header_Length = 0x2A;
            this.Header_Info = 0x00;

            // This goes through the ObjectID setter, so an array that is not exactly 4 bytes long
            // throws before any later field is set.
            this.ObjectID = objectID;
            this.FutureUse_byte_1 = 0x00;
            this.Card_Function_Type = 0x00;
            // Only the reference is stored. Both the write and the read methods use this object,
            // so a null transponder makes them fail with NullReferenceException.
            this.FileTransponder = transponder;
            // These zero-filled arrays have the exact lengths that the setters require.
            this.TransponderText = new byte[16];
            this.TransponderManifectorInfo = 0x00;
            // The setter's Enum.IsDefined check runs here, so construction needs 0 to be a defined
            // TransponderTypeIdentifier value, or the constructor throws.
            this.ManifectorTransponderTypeIdentifier = 0x00;
            this.ManifectorTransponderSerialNumber = new byte[3];
            this.TransponderText_ViewInfo = 0x00;
            this.ManifectorInfo_ViewInfo = 0x00;
            this.Transponder_MAT_NR = new byte[2];
            this.FutureUse_byte_2 = 0x00;
            this.FutureUse_byte_3 = 0x00;
            this.FutureUse_byte_4 = 0x00;
            this.FutureUse_byte_5 = 0x00;
            this.FutureUse_byte_6 = 0x00;
        }

        #endregion

        #region Override

        /// <summary>
        /// The write order must match the read order in FillFromByteData and the offsets in the
        /// backing field names; moving one line shifts every later field.
        /// </summary>
        public override void BuildByteDataWithoutCrc(SoltedorBinaryWriter writer)
        {
            // Header_Length is written as it is stored; nothing in this method updates it.
            writer.Write(this.Header_Length);
            writer.Write(this.Header_Info);
            writer.Write(this.ObjectID);
            writer.Write(this.FutureUse_byte_1);
            writer.Write(this.Card_Function_Type);
            // The transponder is written as its TypeIdentifier, cast to one byte, followed by its
            // UID. FillFromByteData leaves this block to Transponder.FillFromByteData, so both
            // layouts must agree.
            writer.Write((byte)this.FileTransponder.TypeIdentifier);
            writer.Write(this.FileTransponder.UID);
            // The setters keep this array at 16 bytes and the later ones at 3 and 2 bytes, and
            // every following offset depends on those lengths.
            writer.Write(this.TransponderText);
            writer.Write(this.TransponderManifectorInfo);
            writer.Write(this.ManifectorTransponderTypeIdentifier);
            writer.Write(this.ManifectorTransponderSerialNumber);
            writer.Write(this.TransponderText_ViewInfo);
            writer.Write(this.ManifectorInfo_ViewInfo);
            writer.Write(this.Transponder_MAT_NR);
            writer.Write(this.FutureUse_byte_2);
            writer.Write(this.FutureUse_byte_3);
            writer.Write(this.FutureUse_byte_4);
            writer.Write(this.FutureUse_byte_5);
            writer.Write(this.FutureUse_byte_6);
        }

        /// <summary>
        /// Reads the fields in the same order as BuildByteDataWithoutCrc, then passes the reader,
        /// now after the last reserve byte, to the base class FillFromByteData.
        /// </summary>
        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            // Each value goes through its property, so the setters' checks also run on data read
            // from the stream.
            this.Header_Length                  = reader.ReadByte();
            this.Header_Info                    = reader.ReadByte();
            // If ReadBytes returns fewer than 4 bytes, the ObjectID setter throws.
            this.ObjectID                       = reader.ReadBytes(4);
            this.FutureUse_byte_1               = reader.ReadByte();
            this.Card_Function_Type             = reader.ReadByte();
            // This fills the existing FileTransponder object in place, so it must be non-null, as
            // it is after construction with a non-null transponder.
            this.FileTransponder.FillFromByteData(reader);
            this.TransponderText                = reader.ReadBytes(16);
            this.TransponderManifectorInfo      = reader.ReadByte();
            // A type byte that TransponderTypeIdentifier does not define throws here. Fields read
            // before it are already updated, and the ones after it keep their old values.
            this.ManifectorTransponderTypeIdentifier = reader.ReadByte();
            this.ManifectorTransponderSerialNumber = reader.ReadBytes(3);
            this.TransponderText_ViewInfo       = reader.ReadByte();
            this.ManifectorInfo_ViewInfo        = reader.ReadByte();
            // Short reads in any of these array reads fail the matching length check in the
            // setter.
            this.Transponder_MAT_NR             = reader.ReadBytes(2);
            this.FutureUse_byte_2               = reader.ReadByte();
            this.FutureUse_byte_3               = reader.ReadByte();
            this.FutureUse_byte_4               = reader.ReadByte();
            this.FutureUse_byte_5               = reader.ReadByte();
            this.FutureUse_byte_6               = reader.ReadByte();

            //Intern
            base.FillFromByteData(reader);
        }

        #endregion

        #region Properties

        /// <summary>
        /// Länge dieser Datei.
        /// </summary>
        public byte Header_Length
        {
            get { return Byte00_Header_Length; }
            set { Byte00_Header_Length = value; }
        }

        /// <summary>
        /// Informationsbyte des SOLTEDOR Header. 
        /// </summary>
        public byte Header_Info
        {
            // Setting this replaces all eight bits at once, including the type, version and lock
            // flags below.
            get { return Byte01_Header_Info; }
            set { Byte01_Header_Info = value; }
        }

        /// <summary>
        /// X: Headertyp. 0: Basis Header, 1: Erweiterter Header
        /// </summary>
        public bool Header_Info_Header_Typ
        {
            get
            {
                // Index 0 of the BitArray that TypConvertierungen builds from Header_Info holds
                // the header type flag.
                BitArray array = TypConvertierungen.ByteToBitArray(Byte01_Header_Info);
                return array[0];
            }
            set
            {
                // This is a read-modify-write: only index 0 changes, so the version and lock bits
                // are kept.
                BitArray array = TypConvertierungen.ByteToBitArray(Byte01_Header_Info);
                array[0] = value;
                Byte01_Header_Info = TypConvertierungen.BitArrayToByte(array);
            }
        }

        /// <summary>
        /// Nummer der Header Version 000000 kann nicht vorkommen.
        /// </summary>
        public int Header_Info_Header_Version
        {
            get
            {
                BitArray array = TypConvertierungen.ByteToBitArray(Byte01_Header_Info);
                // The array starts all false, so indices 6 and 7 of the result stay clear and the
                // returned value uses only six bits.
                BitArray tempArray = TypConvertierungen.ByteToBitArray((byte)0x00);

                // Header indices 1 to 6 move down to indices 0 to 5, and the setter does the
                // reverse. Example: a value whose own array has indices 0 and 2 set is stored at
                // header indices 1 and 3, and the getter reads it back as that same value.
                tempArray[0] = array[1];
                tempArray[1] = array[2];
                tempArray[2] = array[3];
                tempArray[3] = array[4];
                tempArray[4] = array[5];
                tempArray[5] = array[6];

                return TypConvertierungen.BitArrayToByte(tempArray);
            }
            set
            {
                // Only indices 0 to 5 of the cast value's array are copied, so anything else in
                // value is dropped without an error.
                BitArray valueTempArray = TypConvertierungen.ByteToBitArray((byte)value);
                
                // The type flag at index 0 and the lock flag at index 7 are read first and written
                // back unchanged.
                BitArray array = TypConvertierungen.ByteToBitArray(Byte01_Header_Info);

                array[1] = valueTempArray[0];
                array[2] = valueTempArray[1];
                array[3] = valueTempArray[2];
                array[4] = valueTempArray[3];
                array[5] = valueTempArray[4];
                array[6] = valueTempArray[5];

                Byte01_Header_Info = TypConvertierungen.BitArrayToByte(array);
            }
        }

        /// <summary>
        /// X: Sperrkennzeichen, 0: alle Zugriffsberechtigungen sindgültig, 1: alle Zugriffsberechtigungen sind ungültig
        /// </summary>
        public bool Header_Info_Gesperrt
        {
            get
            {
                BitArray array = TypConvertierungen.ByteToBitArray(Byte01_Header_Info);
                // Index 7 holds the lock flag.
                return array[7];
            }
            set
            {
                BitArray array = TypConvertierungen.ByteToBitArray(Byte01_Header_Info);
                // Only index 7 changes; the type and version bits are kept.
                array[7] = value;
                Byte01_Header_Info = TypConvertierungen.BitArrayToByte(array);
            }
        }

        /// <summary>
        /// Eindeutige Inhaber ID
        /// </summary>
        public byte[] ObjectID
        {
            // This returns the stored array itself, so changes made through it show up in the next
            // write.
            get { return Byte02_to_Byte05_ObjectID; }
            set
            {
                // A null value throws NullReferenceException at value.Length, before this check
                // runs.
                if(value.Length != 4)
                {
                    throw new ArgumentOutOfRangeException("value", "ObjectID length must by 4 not "+value.Length);
                }
                // The caller's array is kept by reference, so later changes to it change the
                // header.
                Byte02_to_Byte05_ObjectID = value;
            }
        }

        /// <summary>
        /// Byte für Reserve
        /// </summary>
        public byte FutureUse_byte_1
        {
            get { return Byte06_FutureUse_byte_1; }
            set { Byte06_FutureUse_byte_1 = value; }
        }

        /// <summary>
        /// Kartenfunktionstype
        /// </summary>
        public byte Card_Function_Type
        {
            get { return Byte07_Card_Function_Type; }
            set { Byte07_Card_Function_Type = value; }
        }  

        /// <summary>
        /// Transponder der SOLTEDOR Datei
        /// </summary>
        public Transponder FileTransponder
        {
            // Setting a new transponder changes what BuildByteDataWithoutCrc writes for bytes 8 to
            // 15 and which object FillFromByteData fills.
            get { return Byte08_to_Byte15_FileTransponder; }
            set { Byte08_to_Byte15_FileTransponder = value; }
        }

        /// <summary>
        /// Nummerfeld
        /// </summary>
        public byte[] TransponderText
        {
            get { return Byte16_to_Byte31_TransponderText; }
            set 
            {
                // It must be exactly sixteen bytes, so a shorter text has to be padded by the
                // caller.
                if (value.Length != 16)
                {
                    throw new ArgumentOutOfRangeException("value", "TransponderText length must by 16 not " + value.Length);
                }
                // The array is stored by reference, like ObjectID.
                Byte16_to_Byte31_TransponderText = value; 
            }
        }

        /// <summary>
        /// Informationsfeld über Transpondererstellung
        /// </summary>
        public byte TransponderManifectorInfo
        {
            get { return Byte32_TransponderManifectorInfo; }
            set { Byte32_TransponderManifectorInfo = value; }
        }

        /// <summary>
        /// Transponderinformationsfeld Typenkennung
        /// </summary>
        public byte ManifectorTransponderTypeIdentifier
        {
            get { return Byte33_T_MFTY; }
            set
            {
                // The byte is widened to int for Enum.IsDefined, so only values listed in
                // TransponderTypeIdentifier are accepted, on construction, on reads and on direct
                // sets.
                if (Enum.IsDefined(typeof(TransponderTypeIdentifier), (int)value))
                {
                    Byte33_T_MFTY = value;
                }
                else
                {
                    throw new ArgumentOutOfRangeException("value", "Manifector Transponder Type not supported");
                }
            }
        }

        /// <summary>
        /// Transponder Seriennummerinformationsfeld
        /// </summary>
        public byte[] ManifectorTransponderSerialNumber
        {
            get { return Byte34_to_Byte36_T_MFSNR; }
            set
            {
                // It must be exactly three bytes, or the setter throws, and the array is stored by
                // reference.
                if (value.Length != 3)
                {
                    throw new ArgumentOutOfRangeException("value", "ManifectorTransponderSerialNumber length must by 3 not " + value.Length);
                }
                Byte34_to_Byte36_T_MFSNR = value;
            }
        }

        /// <summary>
        /// Anzeigeinfo für Transpondertext
        /// </summary>
        public byte TransponderText_ViewInfo
        {
            get { return Byte37_T_TEXT_INF; }
            set { Byte37_T_TEXT_INF = value; }
        }

        /// <summary>
        /// Anzeigeinfo für Transponderinfo
        /// </summary>
        public byte ManifectorInfo_ViewInfo
        {
            get { return Byte38_T_MF_INF; }
            set { Byte38_T_MF_INF = value; }
        }

        /// <summary>
        /// Materialnummerinformation Transponderco
        /// </summary>
        public byte[] Transponder_MAT_NR
        {
            get { return Byte39_to_Byte40_T_CO_MAT_NR; }
            set
            {
                // It must be exactly two bytes, or the setter throws, and the array is stored by
                // reference.
                if (value.Length != 2)
                {
                    throw new ArgumentOutOfRangeException("value", "Transponder_MAT_NR length must by 2 not " + value.Length);
                }
                Byte39_to_Byte40_T_CO_MAT_NR = value;
            }
        }

        /// <summary>
        /// Byte für Reserve
        /// </summary>
        public byte FutureUse_byte_2
        {
            // The reserve bytes are set to 0x00 by the constructor and are otherwise read and
            // written unchanged, with no checks.
            get { return Byte41_FutureUse_byte_2; }
            set { Byte41_FutureUse_byte_2 = value; }
        }

        /// <summary>
        /// Byte für Reserve
        /// </summary>
        public byte FutureUse_byte_3
        {
            get { return Byte42_FutureUse_byte_3; }
            set { Byte42_FutureUse_byte_3 = value; }
        }

        /// <summary>
        /// Byte für Reserve
        /// </summary>
        public byte FutureUse_byte_4
        {
            get { return Byte43_FutureUse_byte_4; }
            set { Byte43_FutureUse_byte_4 = value; }
        }

        /// <summary>
        /// Byte für Reserve
        /// </summary>
        public byte FutureUse_byte_5
        {
            get { return Byte44_FutureUse_byte_5; }
            set { Byte44_FutureUse_byte_5 = value; }
        }

        /// <summary>
        /// Byte für Reserve
        /// </summary>
        public byte FutureUse_byte_6
        {
            get { return Byte45_FutureUse_byte_6; }
            set { Byte45_FutureUse_byte_6 = value; }
        }

        #endregion
    }
}
