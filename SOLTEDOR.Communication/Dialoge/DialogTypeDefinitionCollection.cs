using System;
using System.Collections.Generic;

namespace SOLTEDOR.Communication.Dialoge
{
    public class DialogTypeDefinitionCollection : IEnumerable<SoltedorDialogTypeDefinition>
    {
        IList<SoltedorDialogTypeDefinition> collection = new List<SoltedorDialogTypeDefinition>();

        /// <summary>
        /// Fügt eine TypeDefinition in eine Gruppe ein. Es wird immer geprüft, dass die Versionen in absteigender Reihenfolge sind
        /// </summary>
        /// <param name="typeDefinition"></param>
        public void Add(SoltedorDialogTypeDefinition typeDefinition)
        {
            // Wenn noch keine Einträge enthalten sind, einfach erste Liste befüllen
            if (this.collection.Count == 0)
            {
                this.collection.Add(typeDefinition);
                return;
            }

            // Es muss geschaut werden, wo die Version eingefügt werden muss, die Liste enthält bereits Einträge
            VersionMajorMinor prevVersion = (VersionMajorMinor)"9999.9999";

            for (int i = 0; i < this.collection.Count; i++)
            {
                // Eine Version wird dann eingefügt, wenn die neue einzufügende Version größer ist, als alles gezeigt wurde aber kleiner ist als die aktuell zu vergleichende
                var currentVersion = this.collection[i].SinceVersion;

                if (typeDefinition.SinceVersion < prevVersion && 
                    typeDefinition.SinceVersion > currentVersion)
                {
                    this.collection.Insert(i, typeDefinition);
                    return;
                }

                prevVersion = currentVersion;

                // Wenn das Ende der Liste erreicht ist, Versionsdefinition hinten dranhängen und beenden
                if (i == this.collection.Count - 1)
                {
                    this.collection.Add(typeDefinition);
                    return;
                }
            }
        }

        public SoltedorDialogTypeDefinition GetDialogTypeDefinitionForVersion(VersionMajorMinor version)
        {
            if (this.collection.Count == 1) return collection[0];

            for (int i = 0; i < this.collection.Count; i++)
            {
                if (this.collection[i].SinceVersion <= version)
                {
                    return this.collection[i];
                }
            }

            // Es wurde keine gültige Version gefunden, trotz 2 oder mehr Einträgen
            return null;
        }

        #region IEnummerable

        public IEnumerator<SoltedorDialogTypeDefinition> GetEnumerator()
        {
            return this.collection.GetEnumerator();
        }

        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
        {
            return this.collection.GetEnumerator();
        }

        #endregion
    }
}
