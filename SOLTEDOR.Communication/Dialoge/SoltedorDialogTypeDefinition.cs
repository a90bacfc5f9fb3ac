/*
 * Describes one dialog type: its command byte, the .NET type it maps to, whether it is a response,
 * and the version from which it applies.
 */
using System;

namespace SOLTEDOR.Communication.Dialoge
{
    public class SoltedorDialogTypeDefinition
    {
        public byte Command
        {
            get;
            set;
        }

        public Type Typ
        {
            get;
            set;
        }

        public bool IsResponse
        {
            get;
            set;
        }

        public VersionMajorMinor SinceVersion
        {
            get;
            set;
        }

        public override string ToString()
        {
            // Typ must be set, because its Name is read here.
            return string.Format("0x{0:X2};{1};{2};{3}", this.Command, this.Typ.Name, this.SinceVersion, this.IsResponse);
        }
    }
}
