using System;
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools.Binary;
using SOLTEDOR.HelpFunctions.Tools;

namespace SOLTEDOR.Dialogs.Mifare
{
    /// <summary>
    /// Writes a routing entry at Index. The values 0xFD to 0xFF are special positions handled by
    /// the node rather than real slots.
    /// </summary>
    public class RoutingWriteRequest : SoltedorDialog
    {
        public const byte Index_NextFree = 0xFF;
        // hilft beim wiedererkennen der eigene Eintraege im Rounting (Klasse D / Alarmgrabber)
        public const byte Index_Verheiratung = 0xFE; // hinzufuegen an dieser Stelle wird vom MMC verwendet um neu zu verheiraten
        public const byte Index_UpdateByTypSnr_Or_AddNextFree = 0xFD; //(aktualisiere den Wert an dieser Pos, wenn schon vorhanden (identifiziert sich über TypSnr), ansonste füge am nächten frei Pos hinzu)

        /// <summary>
        /// Not set by the constructor, so it stays 0 unless the caller assigns it.
        /// </summary>
        public byte Index { get; set; }
        public RoutingDataset Daten { get; set; }

        /// <summary>
        /// write macro-command defined to 0x6b
        /// </summary>
        public static byte DialogCommand = 0x6B;

        public RoutingWriteRequest()
            : base(DialogCommand, SoltedorDialogAccessRightFlags.Ausloeser | SoltedorDialogAccessRightFlags.Parameter | SoltedorDialogAccessRightFlags.Admin | SoltedorDialogAccessRightFlags.Wartung)
        {
            Daten = new RoutingDataset();
        }

        private RoutingWriteRequest(byte command, SoltedorDialogAccessRightFlags accessRights)
            : base(command, accessRights)
        {
        }

        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            writer.Write(Index);
            writer.Write(Daten);
        }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            Index = reader.ReadByte();
            Daten = new RoutingDataset();
            reader.ReadObject(Daten);
        }
    }
}
