/*
 * Maps a transponder type code, given as a hex string, an int, a byte or a
 * TransponderTypeIdentifier, to a file-system kind, a size label and a family label, and also
 * offers two byte-array helpers. Each string overload parses the hex text, narrows it to a byte
 * and forwards it to the typed overload. Parse and mapping failures therefore end in one fallback:
 * TransponderFileSystemType.None or "Unknown", with a logged warning in place of an exception. The
 * class keeps no state apart from the shared logger. TransponderWithData relies on
 * GetTransponderFileSystem to choose how it wraps file data.
 */
using System;
using System.Linq;
using SOLTEDOR.Enums.Transponder;
using System.Globalization;

namespace SOLTEDOR.Transponders.Helper
{
    public static class TransponderHelpers
    {

        /// <summary>
        /// Shared by every method here; only the catch blocks write to it, always at warning level.
        /// </summary>
        static readonly NLog.Logger logger = NLog.LogManager.GetCurrentClassLogger();

        public static TransponderFileSystemType GetTransponderFileSystem(string hexString)
        {
            try
            {
                // HexNumber accepts bare hex digits without a 0x prefix, so "1A" gives 26, while
                // null, empty or malformed text throws and lands in the catch. The byte cast
                // truncates in the default unchecked context, so "1FF" (511) keeps only its low
                // byte, 255. No byte overload exists for this method, so the byte widens to int
                // and takes the int overload.
                return GetTransponderFileSystem((byte)int.Parse(hexString, NumberStyles.HexNumber));
            }
            catch (Exception ex)
            {
                logger.Warn("Abgefangene Exception in GetTransponderFileSystem. Gebe TransponderFileSystemType.None zurück.", ex);
                return TransponderFileSystemType.None;
            }
        }

        /// <summary>
        /// Casting an int to the enum does not check that the value is a defined member; an
        /// undefined value reaches the switch and takes its default branch, returning None.
        /// </summary>
        public static TransponderFileSystemType GetTransponderFileSystem(int Type)
        {
            try
            {
                return GetTransponderFileSystem((TransponderTypeIdentifier)Type);
            }
            catch (Exception ex)
            {
                logger.Warn("Abgefangene Exception in GetTransponderFileSystem. Gebe TransponderFileSystemType.None zurück.", ex);
                return TransponderFileSystemType.None;
            }
        }

        public static TransponderFileSystemType GetTransponderFileSystem(TransponderTypeIdentifier Type)
        {
            try
            {
                // Only the first group of types maps to Offset and only the second group maps to
                // Address. Every other member, including Mifare_DF256 and all LEGIC and iClass
                // types, maps to None, which makes the sector/file Add of TransponderWithData
                // throw for such a transponder.
                switch (Type)
                {
                    case TransponderTypeIdentifier.Mifare_1K:
                    case TransponderTypeIdentifier.Mifare_S70:
                    case TransponderTypeIdentifier.Mifare_1KUID7:
                    case TransponderTypeIdentifier.Mifare_S70UID7:
                    case TransponderTypeIdentifier.Mifare_XMTC:
                        return TransponderFileSystemType.Offset;
                    case TransponderTypeIdentifier.Mifare_DF2K:
                    case TransponderTypeIdentifier.Mifare_DF4K:
                    case TransponderTypeIdentifier.Mifare_DF8K:
                    case TransponderTypeIdentifier.Mifare_DF:
                    case TransponderTypeIdentifier.Mifare_DF2KEV2:
                    case TransponderTypeIdentifier.Mifare_DF4KEV2:
                    case TransponderTypeIdentifier.Mifare_DF8KEV2:
                    case TransponderTypeIdentifier.Mifare_DFEV2:
                        return TransponderFileSystemType.Address;
                    default:
                        return TransponderFileSystemType.None;

                }
            }
            catch (Exception ex)
            {
                logger.Warn("Abgefangene Exception in GetTransponderFileSystem. Gebe TransponderFileSystemType.None zurück.", ex);
                return TransponderFileSystemType.None;
            }
        }


        public static string GetTransponderTypSizeAsString(string hexString)
        {
            try
            {
                // Same parsing and byte truncation as the GetTransponderFileSystem string
                // overload; any parse failure yields "Unknown".
                return GetTransponderTypSizeAsString((byte)int.Parse(hexString, NumberStyles.HexNumber));
            }
            catch (Exception ex)
            {
                logger.Warn("Abgefangene Exception in GetTransponderTypSizeAsString. Gebe 'Unknown' zurück.", ex);
                return "Unknown";
            }
        }

        /// <summary>
        /// The byte is cast straight to the enum, so a value with no case returns "Unknown" from
        /// the default branch instead of going through the catch.
        /// </summary>
        public static string GetTransponderTypSizeAsString(byte Type)
        {
            try
            {
                // Callers receive these literal strings, so any comparison must match them
                // exactly, case included. Types with no case here, such as Mifare_DF, Mifare_DF256
                // or the Ultralight and SmartMX members, get "Unknown".
                switch ((TransponderTypeIdentifier)Type)
                {
                    case TransponderTypeIdentifier.LEGIC_Prime_4bit:
                    case TransponderTypeIdentifier.LEGIC_Advant_256Byte:
                        return "256Byte";
                    case TransponderTypeIdentifier.Mifare_1KUID7:
                        return "1K/7-Byte-UID";
                    case TransponderTypeIdentifier.Mifare_1K:
                    case TransponderTypeIdentifier.Mifare_XMTC:
                    case TransponderTypeIdentifier.LEGIC_Prime_8bit:
                    case TransponderTypeIdentifier.LEGIC_Advant_4K_A0A1:
                        return "1K";
                    case TransponderTypeIdentifier.Mifare_PlusS2K:
                    case TransponderTypeIdentifier.Mifare_PlusX2K:
                    case TransponderTypeIdentifier.Mifare_DF2K:
                    case TransponderTypeIdentifier.Mifare_DF2KEV2:
                    case TransponderTypeIdentifier.LEGIC_Advant:
                    case TransponderTypeIdentifier.iClass_PicoPassMode_16K:
                    case TransponderTypeIdentifier.LEGIC_Prime_4bit_Old:
                        return "2K";
                    case TransponderTypeIdentifier.Mifare_PlusS2KUID7:
                    case TransponderTypeIdentifier.Mifare_PlusX2KUID7:
                        return "2K/7";
                    case TransponderTypeIdentifier.Mifare_PlusS4K:
                    case TransponderTypeIdentifier.Mifare_PlusX4K:
                    case TransponderTypeIdentifier.Mifare_DF4K:
                    case TransponderTypeIdentifier.Mifare_DF4KEV2:
                    case TransponderTypeIdentifier.LEGIC_Advant_4K:
                    case TransponderTypeIdentifier.LEGIC_Prime_8bit_Old:
                        return "4K";
                    case TransponderTypeIdentifier.Mifare_S70:
                        return "4k/4-Byte-UID";
                    case TransponderTypeIdentifier.Mifare_S70UID7:
                    case TransponderTypeIdentifier.Mifare_PlusS4KUID7:
                    case TransponderTypeIdentifier.Mifare_PlusX4KUID7:
                        return "4K/7-Byte-UID";
                    case TransponderTypeIdentifier.Mifare_DF8K:
                    case TransponderTypeIdentifier.Mifare_DF8KEV2:
                        return "8K";
                    case TransponderTypeIdentifier.LEGIC_MIM_256:
                        return "9K";
                    case TransponderTypeIdentifier.iClass_iClassMode_16K:
                    case TransponderTypeIdentifier.iClass_6K:
                        return "16K";
                    case TransponderTypeIdentifier.iClass_16K:
                    case TransponderTypeIdentifier.iClass_2K:
                        return "32K";
                    case TransponderTypeIdentifier.LEGIC_Advant_128Byte:
                        return "128Byte";
                    default:
                        return "Unknown";
                }
            }
            catch (Exception ex)
            {
                logger.Warn("Abgefangene Exception in GetTransponderTypSizeAsString. Gebe 'Unknown' zurück.", ex);
                return "Unknown";
            }
        }

        public static string GetTransponderTypAsString(string hexString)
        {
            try
            {
                // Same hex parsing and truncation as the other string overloads; a parse failure
                // yields "Unknown".
                return GetTransponderTypAsString((byte)int.Parse(hexString, NumberStyles.HexNumber));
            }
            catch (Exception ex)
            {
                logger.Warn("Abgefangene Exception in GetTransponderTypAsString. Gebe 'Unknown' zurück.", ex);
                return "Unknown";
            }
        }
        public static string GetTransponderTypAsString(byte Type)
        {
            try
            {
                // This family mapping is independent of the size mapping: a type can get a family
                // name here while its size label is "Unknown", for example Mifare_DF or Mifare_UL.
                switch ((TransponderTypeIdentifier)Type)
                {
                    case TransponderTypeIdentifier.Mifare_1K:
                    case TransponderTypeIdentifier.Mifare_S70:
                    case TransponderTypeIdentifier.Mifare_1KUID7:
                    case TransponderTypeIdentifier.Mifare_S70UID7:
                    case TransponderTypeIdentifier.Mifare_XMTC:
                        return "Classic";
                    case TransponderTypeIdentifier.Mifare_DF2K:
                    case TransponderTypeIdentifier.Mifare_DF256:
                    case TransponderTypeIdentifier.Mifare_DF4K:
                    case TransponderTypeIdentifier.Mifare_DF8K:
                    case TransponderTypeIdentifier.Mifare_DF:
                        return "DESFire";
                    case TransponderTypeIdentifier.Mifare_DF2KEV2:
                    case TransponderTypeIdentifier.Mifare_DF4KEV2:
                    case TransponderTypeIdentifier.Mifare_DF8KEV2:
                    case TransponderTypeIdentifier.Mifare_DFEV2:
                        return "DESFire EV2";
                    case TransponderTypeIdentifier.Mifare_PlusS2K:
                    case TransponderTypeIdentifier.Mifare_PlusS2KUID7:
                    case TransponderTypeIdentifier.Mifare_PlusS4K:
                    case TransponderTypeIdentifier.Mifare_PlusS4KUID7:
                        return "Mifare Plus S";
                    case TransponderTypeIdentifier.Mifare_PlusX2K:
                    case TransponderTypeIdentifier.Mifare_PlusX2KUID7:
                    case TransponderTypeIdentifier.Mifare_PlusX4K:
                    case TransponderTypeIdentifier.Mifare_PlusX4KUID7:
                        return "Mifare Plus X";
                    case TransponderTypeIdentifier.Mifare_P70_2K_L3:
                    case TransponderTypeIdentifier.Mifare_P70_1K_L3:
                        return "Mifare Plus";
                    case TransponderTypeIdentifier.Mifare_UL:
                    case TransponderTypeIdentifier.Mifare_UL_EV1:
                        return "Mifare Ultralight";
                    case TransponderTypeIdentifier.Mifare_SmartMX_1K:
                    case TransponderTypeIdentifier.Mifare_SmartMX_4K:
                        return "Mifare SmartMX";
                    case TransponderTypeIdentifier.LEGIC_Advant_4K:
                    case TransponderTypeIdentifier.LEGIC_Advant:
                    case TransponderTypeIdentifier.LEGIC_Advant_128Byte:
                    case TransponderTypeIdentifier.LEGIC_Advant_256Byte:
                    case TransponderTypeIdentifier.LEGIC_Advant_4K_A0A1:
                        return "Legic Advant";
                    case TransponderTypeIdentifier.LEGIC_Prime_4bit:
                    case TransponderTypeIdentifier.LEGIC_Prime_8bit:
                        return "Legic Prime";
                    case TransponderTypeIdentifier.iClass_PicoPassMode_16K:    //0A8h
                    case TransponderTypeIdentifier.iClass_iClassMode_16K:    //0A9h
                    case TransponderTypeIdentifier.iClass_16K://0AAh
                    case TransponderTypeIdentifier.iClass_6K://0ADh
                    case TransponderTypeIdentifier.iClass_2K://0AEh
                        return "HID iClass";
                    case TransponderTypeIdentifier.TIRIS_TagID_96Bit:
                        return "TagId";
                    case TransponderTypeIdentifier.ICode_1:
                        return "I-Code";
                    case TransponderTypeIdentifier.LF_TempSens_1768Bit:
                        return "TempSens";
                    case TransponderTypeIdentifier.my_d:
                        return "my-d";
                    case TransponderTypeIdentifier.LEGIC_Prime_4bit_Old:   //0B1h
                    case TransponderTypeIdentifier.LEGIC_Prime_8bit_Old:   //0B3h
                    case TransponderTypeIdentifier.LEGIC_MIM_256:    //0B4h    
                    case TransponderTypeIdentifier.LEGIC_MIM_1024:    //0B5h    
                        return "Felica";
                    case TransponderTypeIdentifier.CEPAS:  //0B8h
                        return "CEPAS";
                    default:
                        return "Unknown";
                }
            }
            catch (Exception ex)
            {
                logger.Warn("Abgefangene Exception in GetTransponderTypAsString. Gebe 'Unknown' zurück.", ex);
                return "Unknown";
            }
        }

        /// <summary>
        /// Returns a reversed copy and leaves the input untouched: {1, 2, 3} becomes {3, 2, 1}. An
        /// empty array gives an empty array, and a null array throws when its Length is read.
        /// </summary>
        public static byte[] CreateInvertByteArray(byte[] inputByteArray)
        {
            byte[] newArray = new byte[inputByteArray.Length];
            System.Buffer.BlockCopy(inputByteArray, 0, newArray, 0, newArray.Length);
            Array.Reverse(newArray);
            return newArray;
        }

        /// <summary>
        /// Encodes the low 16 bits of inputInt big-endian, high byte first, in a new two-byte
        /// array.
        /// </summary>
        public static byte[] Create2ByteByteArrayFromInt(int inputInt)
        {
            // Only the upper bound is checked. A negative value passes and is reduced to its low
            // 16 bits, so -1 gives {0xFF, 0xFF}.
            if (inputInt > UInt16.MaxValue)
            {
                throw new ArgumentOutOfRangeException("inputInt", "Create2ByteArrayFromInt, input  must by max 65535 not " + inputInt);
            }
            byte[] outputArray = new byte[2];
            for (int i = 0; i < 2; i++)
            {
                int place0 = i * 8;
                // For 4660 (0x1234), i = 0 masks 0x34 into index 1, and i = 1 masks 0x1200 and
                // shifts it down to 0x12 for index 0, giving {0x12, 0x34}.
                outputArray[1 - i] = (byte)((inputInt & (0xFF << place0)) >> place0);
            }
            return outputArray;
        }
    }

}
