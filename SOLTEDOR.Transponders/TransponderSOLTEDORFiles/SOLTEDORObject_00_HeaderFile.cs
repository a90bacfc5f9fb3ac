using SOLTEDOR.HelpFunctions.Tools;
using SOLTEDOR.HelpFunctions.Tools.Binary;
using SOLTEDOR.Transponders.Helper;
using System;
using System.Collections;
using System.IO;

namespace SOLTEDOR.Transponders.TransponderSOLTEDORFiles
{
    /// <summary>
    /// Stellt das mID_File des Transpoders dar
    /// </summary>
    public class SOLTEDORObject_00_HeaderFile : TransponderFileWithChecksum
    {
        #region Privat_Felder

        #region AuxFields private
        /// <summary>
        /// AuxField 01 - Start-Sektor der Datei
        /// </summary>
        private byte Header_File_Sector_Start = 0x00;
        /// <summary>
        /// AuxField 02 - Anzahl der Sektoren der Datei
        /// </summary>
        private byte Header_File_Sector_Count = 0x00;
        #endregion

        #region ObjektInhalt private
        /// <summary>
        /// Byte 00 - Gesamt-Länge Header [Bytes]
        /// </summary>
        private byte Byte00_Header_Length = 0x00;
        /// <summary>
        /// Byte 01 - Informations-Feld des Headers
        /// </summary>
        private byte Byte01_Header_Info = 0x00;
        /// <summary>
        /// Byte 02-05 - Objekt-ID
        /// </summary>
        private byte[] Byte02_to_Byte05_ObjectID = new byte[4];
        /// <summary>
        /// Byte 06 - Intelligenz-Informationen der Karte
        /// </summary>
        private byte Byte06_Card_Intelligent_Info = 0x00;
        /// <summary>
        /// Byte 07 - Funktions-Typ der Karte 
        /// </summary>
        private byte Byte07_Card_Function_Type = 0x00;
        /// <summary>
        /// Byte 08-15 - Transponder Struktur
        /// </summary>
        private Transponder Byte08_to_Byte15_FileTransponder;
        /// <summary>
        /// Byte 16 - aktuell verwendete Wochenschaltung
        /// </summary>
        private byte Byte16_PrivateWeekSheduleID = 0x00;
        /// <summary>
        /// Byte 17-19 - Gültigkeit ab Datum
        /// </summary>
        private byte[] Byte17_to_Byte19_From_Date = new byte[3];
        /// <summary>
        /// Byte 20-22 - Gültigkeit bis Datum
        /// </summary>
        private byte[] Byte20_to_Byte22_To_Date = new byte[3];
        /// <summary>
        /// Byte 23 - Anzahl der Transponderseintraege auf der Blacklist
        /// </summary>
        private byte Byte23_Blacklist_Count = 0x00;
        /// <summary>
        /// Byte 24-25 - Anzahl der Transponderseintraege auf der Whitelist Device
        /// </summary>
        private byte[] Byte24_to_Byte25_Device_Count = new byte[2];
        /// <summary>
        /// Byte 26 - Area-Datei Start Sektor
        /// </summary>
        private byte Byte26_Area_Flie_Sector_Start = 0x00;
        /// <summary>
        /// Byte 27 - Area-Datei Sektor-Anzahl
        /// </summary>
        private byte Byte27_Area_Flie_Sector_Count = 0x00;
        /// <summary>
        /// Byte 28 - Device-Datei Start Sektor
        /// </summary>
        private byte Byte28_Device_Flie_Sector_Start = 0x00;
        /// <summary>
        /// Byte 29 - Device-Datei Sektor-Anzahl
        /// </summary>
        private byte Byte29_Device_Flie_Sector_Count = 0x00;
        /// <summary>
        /// Byte 30 - Blacklist-Datei Start Sektor
        /// </summary>
        private byte Byte30_Blacklist_Flie_Sector_Start = 0x00;
        /// <summary>
        /// Byte 31 - Blacklist-Datei Sektor-Anzahl
        /// </summary>
        private byte Byte31_Blacklist_Flie_Sector_Count = 0x00;
        /// <summary>
        /// Byte 32-35 - CRC-32 Area-Datei
        /// </summary>
        private byte[] Byte32_to_Byte35_Area_File_CRC32 = new byte[4];
        /// <summary>
        /// Byte 36-39 - CRC-32 Device-Datei
        /// </summary>
        private byte[] Byte36_to_Byte39_Device_File_CRC32 = new byte[4];
        /// <summary>
        /// Byte 40-43 - CRC-32 Blacklist-Datei
        /// </summary>
        private byte[] Byte40_to_Byte43_Blacklist_File_CRC32 = new byte[4];
        /// <summary>
        /// Byte 44 - Expansionsturgruppenintelligenz und Ticket Status
        /// </summary>
        private byte Byte44_ExpGroup_And_Ticket = 0x00;
        /// <summary>
        /// Byte 45 - Angabe von zusätzlichenen optionell betrieben Dateien
        /// </summary>
        private byte Byte45_Optinal_Files = 0x00;
        #endregion

        #endregion

        #region Konstruktoren

        /// <summary>
        /// Erstellt eine Instanz der SOLTEDORObject_00_HeaderFile Klasse
        /// </summary>
        public SOLTEDORObject_00_HeaderFile()
        {
            // The placeholder transponder uses type NULL and a 7-byte UID, so bytes 08-15 are one
            // type byte plus seven UID bytes.
            Transponder payTransponder = new Transponder(Enums.Transponder.TransponderTypeIdentifier.NULL, new byte[7]);

            // Header sector position and count are not part of the byte layout; they stay zero
            // until the caller places the file on the card.
            Header_File_Sector_Start = 0x00;//muss später gesetzt werden
            Header_File_Sector_Count = 0x00;//muss später gesetzt werden
            // 0x30 is 48, the header length this object declares in byte 00; the written fields
            // occupy bytes 00-45.
            this.Header_Length = 0x30;
            this.Header_Info = 0x00;
            // ObjectID must be exactly 4 bytes; the setter throws on any other length.
            this.ObjectID = new byte[4] { 0x10, 0x00, 0x00, 0x00 };
            this.Card_Intelligent_Info = 0x00;
            this.Card_Function_Type = 0x00;
            this.FileTransponder = payTransponder;
            this.WeekSheduleID = 0x00;
            this.From_Date = new byte[3] { 0x00, 0x00, 0x00 };
            this.To_Date = new byte[3] { 0x00, 0x00, 0x00 };
            this.Blacklist_Count = 0x00;
            this.Device_Count = new byte[2] { 0x00, 0x00 };
            this.Area_Flie_Sector_Start = 0x00;
            this.Area_Flie_Sector_Count = 0x00;
            this.Device_Flie_Sector_Start = 0x00;
            this.Device_Flie_Sector_Count = 0x00;
            this.Blacklist_Flie_Sector_Start = 0x00;
            this.Blacklist_Flie_Sector_Count = 0x00;
            // All three file checksums start as 0xFF bytes and are only replaced when the caller
            // sets them or a card is read.
            this.Area_File_CRC32 = new byte[4] { 0xFF, 0xFF, 0xFF, 0xFF };
            this.Device_File_CRC32 = new byte[4] { 0xFF, 0xFF, 0xFF, 0xFF };
            this.Blacklist_File_CRC32 = new byte[4] { 0xFF, 0xFF, 0xFF, 0xFF };
            this.ExpGroup_And_Ticket = 0x00;
            this.Optinal_Files = 0x00;
        }

        /// <summary>
        /// Erstellt eine Instanz der SOLTEDORObject_00_HeaderFile Klasse
        /// </summary>
        /// <param name="objectID">Objekt-ID des Transponders</param>
        /// <param name="transponder">Transponderstruktur</param>
        public SOLTEDORObject_00_HeaderFile(byte[] objectID, Transponder transponder)
        {
            Header_File_Sector_Start = 0x00;//muss später gesetzt werden
            Header_File_Sector_Count = 0x00;//muss später gesetzt werden
            this.Header_Length = 0x30;
            this.Header_Info = 0x00;
            // The setter throws ArgumentOutOfRangeException unless objectID has exactly 4 bytes;
            // null is not checked before reading Length.
            this.ObjectID = objectID;
            this.Card_Intelligent_Info = 0x00;
            this.Card_Function_Type = 0x00;
            // The transponder is stored by reference, so later changes to it show up in this
            // header.
            this.FileTransponder = transponder;
            this.WeekSheduleID = 0x00;
            this.From_Date = new byte[3] { 0x00, 0x00, 0x00 };
            this.To_Date = new byte[3] { 0x00, 0x00, 0x00 };
            this.Blacklist_Count = 0x00;
            this.Device_Count = new byte[2] { 0x00, 0x00 };
            this.Area_Flie_Sector_Start = 0x00;
            this.Area_Flie_Sector_Count = 0x00;
            this.Device_Flie_Sector_Start = 0x00;
            this.Device_Flie_Sector_Count = 0x00;
            this.Blacklist_Flie_Sector_Start = 0x00;
            this.Blacklist_Flie_Sector_Count = 0x00;
            this.Area_File_CRC32 = new byte[4] { 0xFF, 0xFF, 0xFF, 0xFF };
            this.Device_File_CRC32 = new byte[4] { 0xFF, 0xFF, 0xFF, 0xFF };
            this.Blacklist_File_CRC32 = new byte[4] { 0xFF, 0xFF, 0xFF, 0xFF };
            this.ExpGroup_And_Ticket = 0x00;
            this.Optinal_Files = 0x00;
        }

        #endregion

        #region Methoden

        /// <summary>
        /// Schreibt die Bytes der Datei ohne CRC
        /// </summary>
        public override void BuildByteDataWithoutCrc(SoltedorBinaryWriter writer)
        {
            // Field order here must match FillFromByteData exactly; both define the card layout
            // from byte 00 onward.
            writer.Write(Header_Length);
            writer.Write(Header_Info);
            writer.Write(ObjectID);
            writer.Write(Card_Intelligent_Info);
            writer.Write(Card_Function_Type);
            // The transponder is written as one type byte followed by its UID, which must be 7
            // bytes to keep later offsets right.
            writer.Write((Byte)FileTransponder.TypeIdentifier);
            writer.Write(FileTransponder.UID);
            writer.Write(WeekSheduleID);
            // Both dates and the device count are reversed in byte order on the card;
            // FillFromByteData reverses them back, so the properties hold the opposite order to
            // the card.
            writer.Write(TransponderHelpers.CreateInvertByteArray(From_Date));
            writer.Write(TransponderHelpers.CreateInvertByteArray(To_Date));
            writer.Write(Blacklist_Count);
            writer.Write(TransponderHelpers.CreateInvertByteArray(Device_Count));
            writer.Write(Area_Flie_Sector_Start);
            writer.Write(Area_Flie_Sector_Count);
            writer.Write(Device_Flie_Sector_Start);
            writer.Write(Device_Flie_Sector_Count);
            writer.Write(Blacklist_Flie_Sector_Start);
            writer.Write(Blacklist_Flie_Sector_Count);
            // CRC fields are written as stored, without reversal, unlike the dates and the device
            // count.
            writer.Write(Area_File_CRC32);
            writer.Write(Device_File_CRC32);
            writer.Write(Blacklist_File_CRC32);
            writer.Write(ExpGroup_And_Ticket);
            writer.Write(Optinal_Files);
        }
        /// <summary>
        /// Liest aus der gegebenen Datei die MID File,
        /// die Felder dieses Objekts werden damit überschieben
        /// </summary>
        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            // Reads the same sequence BuildByteDataWithoutCrc writes; any change to one must be
            // mirrored in the other.
            Header_Length = reader.ReadByte();
            Header_Info = reader.ReadByte();
            ObjectID = reader.ReadBytes(4);
            Card_Intelligent_Info = reader.ReadByte();
            Card_Function_Type = reader.ReadByte();
            // Fills the existing FileTransponder in place, so it must not be null when this runs.
            FileTransponder.FillFromByteData(reader);
            WeekSheduleID = reader.ReadByte();
            From_Date = TransponderHelpers.CreateInvertByteArray(reader.ReadBytes(3));
            To_Date = TransponderHelpers.CreateInvertByteArray(reader.ReadBytes(3));
            Blacklist_Count = reader.ReadByte();
            Device_Count = TransponderHelpers.CreateInvertByteArray(reader.ReadBytes(2));
            Area_Flie_Sector_Start = reader.ReadByte();
            Area_Flie_Sector_Count = reader.ReadByte();
            Device_Flie_Sector_Start = reader.ReadByte();
            Device_Flie_Sector_Count = reader.ReadByte();
            Blacklist_Flie_Sector_Start = reader.ReadByte();
            Blacklist_Flie_Sector_Count = reader.ReadByte();
            Area_File_CRC32 = reader.ReadBytes(4);
            Device_File_CRC32 = reader.ReadBytes(4);
            Blacklist_File_CRC32 = reader.ReadBytes(4);
            ExpGroup_And_Ticket = reader.ReadByte();
            Optinal_Files = reader.ReadByte();
            // The base class reads whatever follows the header fields, after all of them have been
            // consumed.
            base.FillFromByteData(reader);
        }

        #endregion

        #region Properties
        /// <summary>
        /// These two values are kept outside the byte layout and are never written or read by this
        /// class.
        /// </summary>
        public byte File_Sector_Start { get { return Header_File_Sector_Start; } set { Header_File_Sector_Start = value; } }
        public byte File_Sector_Count { get { return Header_File_Sector_Count; } set { Header_File_Sector_Count = value; } }

        /// <summary>
        /// Byte 00 - Header Länge
        /// </summary>
        public byte Header_Length { get { return Byte00_Header_Length; } set { Byte00_Header_Length = value; } }
        /// <summary>
        /// Byte 01 - Header Informations Feld
        /// </summary>
        public byte Header_Info { get { return Byte01_Header_Info; } set { Byte01_Header_Info = value; } }
        /// <summary>
        /// Byte 02-05 - Objekt-ID
        /// </summary>
        public byte[] ObjectID
        {
            get { return Byte02_to_Byte05_ObjectID; }
            set
            {
                // Arrays of the wrong length are rejected here so that the writer always emits
                // exactly 4 bytes.
                if (value.Length != 4)
                    throw new ArgumentOutOfRangeException("value", "ObjectID length must by 4 not " + value.Length);
                Byte02_to_Byte05_ObjectID = value;
            }
        }
        /// <summary>
        /// Byte 06 - Intelligenz Informations Feld
        /// </summary>
        public byte Card_Intelligent_Info { get { return Byte06_Card_Intelligent_Info; } set { Byte06_Card_Intelligent_Info = value; } }
        /// <summary>
        /// Byte 07 - Transponder Funktionstyp
        /// </summary>
        public byte Card_Function_Type { get { return Byte07_Card_Function_Type; } set { Byte07_Card_Function_Type = value; } }
        /// <summary>
        /// Byte 08-15 - Transponder-Informations Struktur
        /// </summary>
        public SOLTEDOR.Transponders.Transponder FileTransponder { get { return Byte08_to_Byte15_FileTransponder; } set { Byte08_to_Byte15_FileTransponder = value; } }
        /// <summary>
        /// Byte 16 - aktuell verwendete Wochenschaltungs-ID
        /// </summary>
        public byte WeekSheduleID { get { return Byte16_PrivateWeekSheduleID; } set { Byte16_PrivateWeekSheduleID = value; } }
        /// <summary>
        /// Byte 17-19 - Gültigkeit ab Datum [3 Bytes]
        /// </summary>
        public byte[] From_Date
        {
            get { return Byte17_to_Byte19_From_Date; }
            set
            {
                // Requires 3 bytes, the field's size on the card.
                if (value.Length != 3)
                    throw new ArgumentOutOfRangeException("value", "From_Date length must by 3 not " + value.Length);
                Byte17_to_Byte19_From_Date = value;
            }
        }
        /// <summary>
        /// Byte 20-22 - Gültigkeit bis Datum [3 Bytes]
        /// </summary>
        public byte[] To_Date
        {
            get { return Byte20_to_Byte22_To_Date;
            }
            set
            {
                // Requires 3 bytes, the field's size on the card.
                if (value.Length != 3)
                    throw new ArgumentOutOfRangeException("value", "To_Date length must by 3 not " + value.Length);
                Byte20_to_Byte22_To_Date = value;
            }
        }
        /// <summary>
        /// Byte 23 - Anzahl Einträge auf der Blacklist
        /// </summary>
        public byte Blacklist_Count { get { return Byte23_Blacklist_Count; } set { Byte23_Blacklist_Count = value; } }
        /// <summary>
        /// Byte 24-25 - Anzahl Einträge der Whitelistdevices
        /// </summary>
        public byte[] Device_Count
        {
            get { return Byte24_to_Byte25_Device_Count; }
            set
            {
                // Requires 2 bytes; they are reversed before writing, like the dates.
                if (value.Length != 2)
                    throw new ArgumentOutOfRangeException("value", "Device_Count length must by 2 not " + value.Length);
                Byte24_to_Byte25_Device_Count = value;
            }
        }
        /// <summary>
        /// Byte 26 - Sektorenstart der Area-Datei
        /// </summary>
        public byte Area_Flie_Sector_Start { get { return Byte26_Area_Flie_Sector_Start; } set { Byte26_Area_Flie_Sector_Start = value; } }
        /// <summary>
        /// Byte 27 - Anzahl Sektoren der Area-Datei
        /// </summary>
        public byte Area_Flie_Sector_Count { get { return Byte27_Area_Flie_Sector_Count; } set { Byte27_Area_Flie_Sector_Count = value; } }
        /// <summary>
        /// Byte 28 - Sektorenstart der Device-Datei
        /// </summary>
        public byte Device_Flie_Sector_Start { get { return Byte28_Device_Flie_Sector_Start; } set { Byte28_Device_Flie_Sector_Start = value; } }
        /// <summary>
        /// Byte 29 - Anzahl Sektoren der Device-Datei
        /// </summary>
        public byte Device_Flie_Sector_Count { get { return Byte29_Device_Flie_Sector_Count; } set { Byte29_Device_Flie_Sector_Count = value; } }
        /// <summary>
        /// Byte 30 - Sektorenstart der Blacklist-Datei
        /// </summary>
        public byte Blacklist_Flie_Sector_Start { get { return Byte30_Blacklist_Flie_Sector_Start; } set { Byte30_Blacklist_Flie_Sector_Start = value; } }
        /// <summary>
        /// Byte 31 - Anzahl Sektoren der Blacklist-Datei
        /// </summary>
        public byte Blacklist_Flie_Sector_Count { get { return Byte31_Blacklist_Flie_Sector_Count; } set { Byte31_Blacklist_Flie_Sector_Count = value; } }
        /// <summary>
        /// Byte 32-35 - CRC32 Area-Datei
        /// </summary>
        public byte[] Area_File_CRC32
        {
            get { return Byte32_to_Byte35_Area_File_CRC32; }
            set
            {
                // The setter keeps the array it is given, so changes made through the getter alter
                // the header directly.
                if (value.Length != 4)
                    throw new ArgumentOutOfRangeException("value", "Area_File_CRC32 length must by 4 not " + value.Length);
                Byte32_to_Byte35_Area_File_CRC32 = value;
            }
        }
        /// <summary>
        /// Byte 36-39 - CRC32 Device-Datei
        /// </summary>
        public byte[] Device_File_CRC32
        {
            get { return Byte36_to_Byte39_Device_File_CRC32; }
            set
            {
                if (value.Length != 4)
                    throw new ArgumentOutOfRangeException("value", "Device_File_CRC32 length must by 4 not " + value.Length);
                Byte36_to_Byte39_Device_File_CRC32 = value;
            }
        }
        /// <summary>
        /// Byte 40-43 - CRC32 Blacklist-Datei
        /// </summary>
        public byte[] Blacklist_File_CRC32
        {
            get { return Byte40_to_Byte43_Blacklist_File_CRC32; }
            set
            {
                if (value.Length != 4)
                    throw new ArgumentOutOfRangeException("value", "Blacklist_File_CRC32 length must by 4 not " + value.Length);
                Byte40_to_Byte43_Blacklist_File_CRC32 = value;
            }
        }
        /// <summary>
        /// Byte 44 - Expansionsgruppe-Bits (0-1) und Ticket-Status enthalten (2)?
        /// </summary>
        public byte ExpGroup_And_Ticket { get { return Byte44_ExpGroup_And_Ticket; } set { Byte44_ExpGroup_And_Ticket = value; } }
        /// <summary>
        /// Byte 45 - Liste der in der Karte vorhandenen optinalen Dateien
        /// </summary>
        public byte Optinal_Files { get { return Byte45_Optinal_Files; } set { Byte45_Optinal_Files = value; } }
        /// <summary>
        /// Byte 01 Bit 0 - entscheidet ob das Karten Header Format verwendet wird oder nicht
        /// </summary>
        public Boolean Header_Info_Header_Typ { get { return TypConvertierungen.ByteToBitArray(Byte01_Header_Info)[0]; } set { BitArray bitArr = TypConvertierungen.ByteToBitArray(Byte01_Header_Info); bitArr[0] = value; Byte01_Header_Info = TypConvertierungen.BitArrayToByte(bitArr); } }
        /// <summary>
        /// Byte 01 Bit 1-6 - Format Version des Karten Headers
        /// </summary>
        public int Header_Info_Header_Version { get { BitArray tB = TypConvertierungen.ByteToBitArray(Byte01_Header_Info); BitArray b = (TypConvertierungen.ByteToBitArray(0)); b[0] = tB[1]; b[1] = tB[2]; b[2] = tB[3]; b[3] = tB[4]; b[4] = tB[5]; b[5] = tB[6]; return TypConvertierungen.BitArrayToByte(b); } set { BitArray b = (TypConvertierungen.ByteToBitArray((byte)value)); BitArray tB = TypConvertierungen.ByteToBitArray(Byte01_Header_Info); tB[1] = b[0]; tB[2] = b[1]; tB[3] = b[2]; tB[4] = b[3]; tB[5] = b[4]; tB[6] = b[5]; Byte01_Header_Info = TypConvertierungen.BitArrayToByte(tB); } }
        /// <summary>
        /// Byte 01 Bit 7 - zeigt ob die Karte Gesperrt ist
        /// </summary>
        public Boolean Header_Info_Gesperrt { get { return TypConvertierungen.ByteToBitArray(Byte01_Header_Info)[7]; } set { BitArray bitArr = TypConvertierungen.ByteToBitArray(Byte01_Header_Info); bitArr[7] = value; Byte01_Header_Info = TypConvertierungen.BitArrayToByte(bitArr); } }
        /// <summary>
        /// Byte 06 Bit 0 - entscheidet, ob die Karte intelligent ist
        /// </summary>
        public Boolean Card_Intelligent_Info_Inteligent { get { return TypConvertierungen.ByteToBitArray(Byte06_Card_Intelligent_Info)[0]; } set { BitArray bitArr = TypConvertierungen.ByteToBitArray(Byte06_Card_Intelligent_Info); bitArr[0] = value; Byte06_Card_Intelligent_Info = TypConvertierungen.BitArrayToByte(bitArr); } }
        /// <summary>
        /// Byte 06 Bit 1-3 - Intelligenz Areas auf der Karte
        /// </summary>
        public int Card_Intelligent_Area_Max_Count
        {
            get
            {
                BitArray bitArr = TypConvertierungen.ByteToBitArray(Byte06_Card_Intelligent_Info);
                // Bits 1-3 form a 3-bit code: 111=2048, 110=1024, 101=512, 100=256, 011=240,
                // 010=64, 001=48 and 000=0. Bit 1 is the least significant.
                if (bitArr[1] && bitArr[2] && bitArr[3]) return 2048;
                if (!bitArr[1] && bitArr[2] && bitArr[3]) return 1024;
                if (bitArr[1] && !bitArr[2] && bitArr[3]) return 512;
                if (!bitArr[1] && !bitArr[2] && bitArr[3]) return 256;
                if (bitArr[1] && bitArr[2] && !bitArr[3]) return 240;
                if (!bitArr[1] && bitArr[2] && !bitArr[3]) return 64;
                if (bitArr[1] && !bitArr[2] && !bitArr[3]) return 48;
                return 0;
            }
            set
            {
                // Any value is rounded up to the next supported size. For example, 100 becomes
                // 240, 49 becomes 64, 5000 becomes 2048, and 0 or a negative value gives 0.
                BitArray bitArr = TypConvertierungen.ByteToBitArray(Byte06_Card_Intelligent_Info);
                if (value > 1024) { bitArr[1] = true; bitArr[2] = true; bitArr[3] = true; }
                else if (value > 512) { bitArr[1] = false; bitArr[2] = true; bitArr[3] = true; }
                else if (value > 256) { bitArr[1] = true; bitArr[2] = false; bitArr[3] = true; }
                else if (value > 240) { bitArr[1] = false; bitArr[2] = false; bitArr[3] = true; }
                else if (value > 64) { bitArr[1] = true; bitArr[2] = true; bitArr[3] = false; }
                else if (value > 48) { bitArr[1] = false; bitArr[2] = true; bitArr[3] = false; }
                else if (value > 0) { bitArr[1] = true; bitArr[2] = false; bitArr[3] = false; }
                else { bitArr[1] = false; bitArr[2] = false; bitArr[3] = false; }
                // Only bits 1-3 change; the intelligence flag and the group and special-function
                // bits in byte 06 are kept.
                Byte06_Card_Intelligent_Info = TypConvertierungen.BitArrayToByte(bitArr);
            }
        }
        /// <summary>
        /// Byte 06 Bit 4-5 - Transpondergruppe 1-3
        /// </summary>
        public int Transpondergruppe
        {
            // Bit 4 is worth 1 and bit 5 is worth 2, so the range is 0-3.
            get { BitArray b = TypConvertierungen.ByteToBitArray(Byte06_Card_Intelligent_Info); int count = 0; if (b[4]) count += 1; if (b[5]) count += 2; return count; }
            set
            {
                BitArray b = TypConvertierungen.ByteToBitArray(Byte06_Card_Intelligent_Info); switch (value)
                {
                    case 1: b[4] = true; b[5] = false; break;
                    case 2: b[4] = false; b[5] = true; break;
                    case 3: b[4] = true; b[5] = true; break;
                    // Values outside 1-3 clear both bits, which stores group 0.
                    default: b[4] = false; b[5] = false; break;
                }
                Byte06_Card_Intelligent_Info = TypConvertierungen.BitArrayToByte(b);
            }
        }
        /// <summary>
        /// Byte 06 Bit 6-7 - Spezialfunktionen 0-3
        /// </summary>
        public int SpecialFunction
        {
            // Bit 6 is worth 1 and bit 7 is worth 2, so the range is 0-3.
            get { BitArray b = TypConvertierungen.ByteToBitArray(Byte06_Card_Intelligent_Info); int count = 0; if (b[6]) count += 1; if (b[7]) count += 2; return count; }
            set
            {
                BitArray b = TypConvertierungen.ByteToBitArray(Byte06_Card_Intelligent_Info); switch (value)
                {
                    case 1: b[6] = true; b[7] = false; break;
                    case 2: b[6] = false; b[7] = true; break;
                    case 3: b[6] = true; b[7] = true; break;
                    // Values outside 1-3 clear both bits, which stores 0.
                    default: b[6] = false; b[7] = false; break;
                }
                Byte06_Card_Intelligent_Info = TypConvertierungen.BitArrayToByte(b);
            }
        }
        #endregion
    }
}
