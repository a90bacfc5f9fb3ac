/*
 * Base for read requests that state how many elements (Anzahl) to read, starting at Offset. The
 * protected constructor sets both values, but nothing here writes or parses them, so any byte
 * layout is left to the inherited members or to subclasses.
 */
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs
{
    /// <summary>
    /// Klasse für Dialog die von SOLTEDOR-Lesdialogen erben, die mehrere elemente lesen können
    /// </summary>
    public abstract class SoltedorMultiElementReadRequest : SoltedorDialog
    {
        public byte Anzahl
        {
            get;
            set;
        }

        public byte Offset
        {
            get;
            set;
        }

        protected SoltedorMultiElementReadRequest(byte command, SoltedorDialogAccessRightFlags accessRights, byte anzahl, byte offset)
            : base(command, accessRights)
        {
            this.Anzahl = anzahl;
            this.Offset = offset;
        }

        private SoltedorMultiElementReadRequest(byte command, SoltedorDialogAccessRightFlags accessRights)
            : base(command, accessRights)
        {
        }
    }
}
