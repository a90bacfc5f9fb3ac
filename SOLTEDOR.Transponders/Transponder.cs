/*
 * Holds a transponder's type identifier and a seven-byte UID and serialises them as one type byte
 * followed by the UID bytes. The constructors normalise the UID through CheckAndFill_UID.
 * FillFromByteData reads the same eight-byte layout back and rejects type bytes that are not
 * defined members of TransponderTypeIdentifier.
 */
using System;
using SOLTEDOR.Transponders;
using SOLTEDOR.Enums;
using SOLTEDOR.Enums.Transponder;
using SOLTEDOR.HelpFunctions.Tools.Binary;
using SOLTEDOR.Transponders.Interfaces;

namespace SOLTEDOR.Transponders
{
    public class Transponder : SoltedorBinaryBase
    {
        //Transponder Typ Identifier (IPG)
        private TransponderTypeIdentifier typeTdentifier;
        //Transponder UID
        private byte[] uid;

        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            writer.Write((byte)typeTdentifier);
            // Writes whatever array UID currently holds. The eight-byte round trip with
            // FillFromByteData holds only while that array has seven bytes, and the UID setter
            // does not check this.
            writer.Write(uid);
        }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            var typeByte = reader.ReadByte();
            if (!Enum.IsDefined(typeof(TransponderTypeIdentifier), (int)typeByte))
            {
                throw new ArgumentOutOfRangeException("reader", "Transponder Type not supported");
            }
            typeTdentifier = (TransponderTypeIdentifier)typeByte;
            uid = reader.ReadBytes(7);
        }

        public Transponder(byte transponderTypeIdentifier, byte[] UID)
        {
            // Only this byte overload checks that the value is a defined enum member; the enum
            // overload stores any value.
            if (!Enum.IsDefined(typeof(TransponderTypeIdentifier), (int)transponderTypeIdentifier))
            {
                throw new ArgumentOutOfRangeException("transponderTypeIdentifier", "Transponder Type not supported");
            }
            UID = CheckAndFill_UID(UID);
            this.TypeIdentifier = (TransponderTypeIdentifier)transponderTypeIdentifier;
            this.uid = UID;
        }

        public Transponder(TransponderTypeIdentifier transponderTypeIdentifier, byte[] UID)
        {
            UID = CheckAndFill_UID(UID);
            typeTdentifier = transponderTypeIdentifier;
            uid = UID;
        }

        public TransponderTypeIdentifier TypeIdentifier
        {
            get { return typeTdentifier; }
            set { typeTdentifier = value; }
        }

        public byte[] UID
        {
            get { return uid; }
            set { uid = value; }
        }

        private static byte[] CheckAndFill_UID(byte[] UID)
        {
            // A shorter UID is zero-padded at the end, so a four-byte {A, B, C, D} becomes {A, B,
            // C, D, 0, 0, 0}. A longer one reaches the length check and throws, and a null array
            // throws when its Length is read.
            if (UID.Length < 7)
            {
                byte[] newUID = new byte[7];
                System.Buffer.BlockCopy(UID, 0, newUID, 0, UID.Length);
                UID = newUID;
            }
            if (UID.Length != 7)
            {
                throw new ArgumentOutOfRangeException("UID", "Transponder UID length must by 7 not " + UID.Length);
            }
            return UID;
        }
    }
}
