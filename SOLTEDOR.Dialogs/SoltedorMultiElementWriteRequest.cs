/*
 * Base for write requests that carry up to MaxElemente datasets of type T. AddDatensatz enforces
 * the limit. BuildByteData writes the element count, then a block that subclasses supply through
 * WriteOffset, then each dataset in list order. FillFromByteData reads a count and builds that
 * many datasets. CreateSOLTEDORMultiElementDialoge spreads any number of datasets over as many
 * dialogs as needed.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs
{
    /// <summary>
    /// Klasse zum Erstellen eines SOLTEDOR-Schreib-Dialogs, das mehrere Datensätze schreiben lässt.
    /// </summary>
    /// <typeparam name="T">Typ der Datensätze</typeparam>
    public abstract class SoltedorMultiElementWriteRequest<T> : SoltedorDialog
        where T : SoltedorDataset
    {
        private byte _MaxElemente;

        /// <summary>
        /// Die maximale Anzahl an Elementen, die in einem SOLTEDOR transportiert werden kann.
        /// </summary>
        public byte MaxElemente
        {
            get { return this._MaxElemente; }
        }

        public ICollection<T> Elemente
        {
            get;
            set;
        }

        protected SoltedorMultiElementWriteRequest(byte command, SoltedorDialogAccessRightFlags accessRights, byte maxElemente)
            : base(command, accessRights)
        {
            this._MaxElemente = maxElemente;
            this.Elemente = new List<T>();
        }

        private SoltedorMultiElementWriteRequest(byte command, SoltedorDialogAccessRightFlags accessRights)
            : base(command, accessRights) { }


        public byte Anzahl
        {
            get
            {
                // The count is cast to a byte. The MaxElemente cap keeps it in range only while
                // Elemente is filled through AddDatensatz, because the public setter can bypass
                // the limit.
                return (byte)this.Elemente.Count;
            }
        }

        /// <summary>
        /// Fügt einen Datensatz an diesen Dialog an
        /// </summary>
        public void AddDatensatz(T d)
        {
            // With MaxElemente at 0, every call throws.
            if (this.Elemente.Count >= this._MaxElemente)
            {
                throw new ArgumentException("Es ist bereits das Maximum an Datensätzen hinzugefügt worden!", "d");
            }

            this.Elemente.Add(d);
        }

        /// <summary>
        /// Erstellt das Kommando-Byte Array
        /// </summary>
        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            writer.Write(this.Anzahl);
            // Runs between the count and the datasets, so subclass fields always land at that
            // position in the payload.
            this.WriteOffset(writer);
            foreach (T d in this.Elemente)
            {
                SoltedorDataset x = d as SoltedorDataset;
                writer.Write(x);
            }
        }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            // Appends to the existing list without clearing it. Activator needs a public
            // parameterless constructor on T.
            byte anzahl = reader.ReadByte();
            for (int i = 0; i < anzahl; i++)
            {
                T dataset = Activator.CreateInstance<T>();
                dataset.FillFromByteData(reader);
                this.Elemente.Add(dataset);
            }
        }

        /// <summary>
        /// Wird von BuildByteData aufgerufen, um den Offset und andere Parameter, die von einem Dialog
        /// zum anderen unterschiedlich sind, schreiben kann.
        /// </summary>
        protected virtual void WriteOffset(SoltedorBinaryWriter writer)
        {
        }

        public static IEnumerable<TDialog> CreateSOLTEDORMultiElementDialoge<TDialog>(IEnumerable<T> daten)
            where TDialog : SoltedorMultiElementWriteRequest<T>
        {
            TDialog act = null;

            int maxelemente = 0;
            int dataGenerated = 0;

            // This first instance also supplies the limit, so TDialog needs a public parameterless
            // constructor.
            act = Activator.CreateInstance<TDialog>();
            maxelemente = act.MaxElemente;

            foreach (T d in daten)
            {
                // Example with MaxElemente 10 and 25 items: a dialog is yielded before adding the
                // 11th and the 21st item, and the last 5 items follow after the loop, giving three
                // dialogs. Empty input yields none.
                if (dataGenerated > 0 && dataGenerated % maxelemente == 0)
                {
                    yield return act;
                    act = Activator.CreateInstance<TDialog>();
                }

                act.AddDatensatz(d);
                dataGenerated++;
            }

            if (act.Elemente.Any())
            {
                yield return act;
            }
        }
    }
}
