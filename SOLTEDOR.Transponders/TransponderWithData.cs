/*
 * Extends Transponder with three four-byte CRC32 values, a map of file data keyed by file number
 * and a list of access rights. The constructor fixes the file-system kind once, from the type
 * byte, via TransponderHelpers. The four-argument Add uses that kind to wrap raw file data as an
 * address-based TransponderFile or an offset-based TransponderSector before storing it in the map.
 */
using System;
using System.Collections.Generic;
using System.IO;
using SOLTEDOR.Transponders;
using SOLTEDOR.Transponders.Helper;
using SOLTEDOR.Transponders.Interfaces;
using SOLTEDOR.Enums;
using SOLTEDOR.Enums.Transponder;

namespace SOLTEDOR.Transponders
{
    public class TransponderWithData : Transponder
    {
        private TransponderFileSystemType transponderFileSystemType;
        private byte[] areasFileCRC32; //TransponderFileIdentifierSoltedor.KeyFile
        private byte[] devicesFileCRC32; //TransponderFileIdentifierSoltedor.Config
        private byte[] blacklistCRC32; //TransponderFileIdentifierSoltedor.Blacklist
        // Objekt Data
        private Dictionary<TransponderFileIdentifierSoltedor, ITransponderData> data = new Dictionary<TransponderFileIdentifierSoltedor, ITransponderData>();
        // Access Rights
        private List<IAccessRight> accessRights = new List<IAccessRight>();

        public TransponderWithData(byte TypeIdentifier, byte[] UID)
            : base(TypeIdentifier, UID)
        {
            // Computed only here, so a later change to TypeIdentifier through the base setter
            // leaves this kind as it was. The byte argument widens to the int overload.
            transponderFileSystemType = TransponderHelpers.GetTransponderFileSystem(TypeIdentifier);
            // Each CRC value starts as four 0xFF bytes until a caller sets it.
            areasFileCRC32 = new byte[4] { 0xFF, 0xFF, 0xFF, 0xFF }; //TransponderFileIdentifierSoltedor.KeyFile
            devicesFileCRC32 = new byte[4] { 0xFF, 0xFF, 0xFF, 0xFF };  //TransponderFileIdentifierSoltedor.Config
            blacklistCRC32 = new byte[4] { 0xFF, 0xFF, 0xFF, 0xFF };    //TransponderFileIdentifierSoltedor.Blacklist
        }

        public byte[] AreasFileCRC32
        {
            get { return areasFileCRC32; }
            set { areasFileCRC32 = value; }
        }

        public byte[] DevicesFileCRC32
        {
            get { return devicesFileCRC32; }
            set { devicesFileCRC32 = value; }
        }

        public byte[] BlacklistCRC32
        {
            get { return blacklistCRC32; }
            set { blacklistCRC32 = value; }
        }

        #region Add method
        public bool Add(TransponderFileIdentifierSoltedor fileNumber, ITransponderData value)
        {
            // Dictionary.Add throws ArgumentException for a file number that is already present,
            // so each file number can be stored only once; otherwise the method returns true.
            data.Add(fileNumber, value);
            return true;
        }

        public bool Add(IAccessRight value)
        {
            accessRights.Add(value);
            return true;
        }

        public byte GetTransponderTypeAsByte()
        {
            return (byte)TypeIdentifier;
        }

        public byte[] GetTransponderUIDAsByteArray()
        {
            return this.UID;
        }
        #endregion

        public TransponderFileSystemType GetTransponderFileSystemType()
        {
            return transponderFileSystemType;
        }

        public Dictionary<TransponderFileIdentifierSoltedor, ITransponderData> GetData()
        {
            // Returns the live dictionary rather than a copy, so changes a caller makes show up in
            // this object.
            return data;
        }

        public void Add(TransponderFileIdentifierSoltedor fileNumber, byte startSector, byte sectorCount, byte[] fileData)
        {
            // A type that mapped to None at construction, such as any LEGIC or iClass type,
            // reaches the final branch and throws.
            if (transponderFileSystemType == TransponderFileSystemType.Address)
            {
                // XOR with 0xFFFFFF00 inverts the upper 24 bits and keeps the low byte, so file
                // number 0x05 becomes object identifier 0xFFFFFF05, while the map key stays 0x05.
                // startSector and sectorCount are ignored on this path.
                TransponderData.TransponderFile file = new TransponderData.TransponderFile((TransponderFileIdentifierObject)((uint)fileNumber ^ 0xFFFFFF00), new byte[16], fileData);
                this.Add(fileNumber, file);
            }
            else if (transponderFileSystemType == TransponderFileSystemType.Offset)
            {
                // Uses the same identifier transform. The sector form also keeps startSector and
                // sectorCount and takes a new six-byte array where the file form takes a
                // sixteen-byte one.
                TransponderData.TransponderSector sector = new TransponderData.TransponderSector((TransponderFileIdentifierObject)((uint)fileNumber ^ 0xFFFFFF00), startSector, sectorCount, new byte[6], fileData);
                this.Add(fileNumber, sector);
            }
            else
            {
                throw new ArgumentOutOfRangeException("fileNumber", "Transponder File System Type not supported " + transponderFileSystemType.ToString());
            }


        }
    }
}
