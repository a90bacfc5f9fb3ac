using System;
using System.Collections.Generic;
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools.Binary;
using SOLTEDOR.HelpFunctions.Tools;

namespace SOLTEDOR.Dialogs
{
    /// <summary>
    /// Abstrakte Klasse für den Response-Dialog, der mehrere Elemente enthalten kann
    /// </summary>
    /// <typeparam name="T">Der Typ der Datensätze</typeparam>
    public abstract class SoltedorMultiElementReadResponse<T> : SoltedorDialog
        where T : SoltedorDataset
    {
        /// <summary>
        /// Die Länge eines einzelnen Datensatzes vom Typ T
        /// </summary>
        public int DatenstatzLaenge { get; set; }


        /// <summary>
        /// Die Länge der gesammten Kopfdaten
        /// </summary>
        public int HeaderLaenge { get; set; }

        /// <summary>
        /// Die eigentlichen Kopfdaten als Byte-Array
        /// </summary>
        public byte[] Headerdaten { get; set; }

        /// <summary>
        /// Die Datensätze vom Typ T
        /// </summary>
        public ICollection<SoltedorDataset> Elemente { get; set; }

        /// <summary>
        /// Stores the header length and the length of one record for the subclasses to use. This
        /// base FillFromByteData reads nothing.
        /// </summary>
        protected SoltedorMultiElementReadResponse(byte command, SoltedorDialogAccessRightFlags accessRights, int headerLaenge, int datensatzLaenge)
            : base(command, accessRights)
        {
            this.DatenstatzLaenge = datensatzLaenge;
            this.HeaderLaenge = headerLaenge;
            this.Elemente = new List<SoltedorDataset>();
        }

        private SoltedorMultiElementReadResponse(byte command, SoltedorDialogAccessRightFlags accessRights)
            : base(command, accessRights)
        {

        }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
        }
    }
}
