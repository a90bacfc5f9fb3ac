/*
 * Wraps another device connection and refuses to send any dialog whose access-right flags do not
 * match the rights this checker holds. All other calls are forwarded unchanged. The rights are
 * fixed at construction, either given directly or derived from an address-type byte. SendDialog
 * checks them through IsDialogAllowed before handing the dialog to the inner connection. Observer
 * registration, disconnect and dispose go straight to the wrapped connection.
 */
using System;
namespace SOLTEDOR.Communication
{
    using SOLTEDOR.Dialogs;
    using SOLTEDOR.Enums.Firmware;

    public class DialogRightsChecker : SOLTEDOR.Communication.Connection.IDeviceConnection
    {
        public SOLTEDOR.Communication.Connection.IDeviceConnection Connection { get; set; }
        public SoltedorDialogAccessRightFlags AvailableRights { get; set; }
        public SoltedorDevice Device { get; set; }

        public DialogRightsChecker(SOLTEDOR.Communication.Connection.IDeviceConnection connection, SoltedorDialogAccessRightFlags availableRights)
        {
            this.AvailableRights = availableRights;
            this.Connection = connection;
        }

        /// <summary>
        /// The address-type byte is mapped to a single right flag before the main constructor runs.
        /// An unlisted byte yields no rights, so every later SendDialog throws.
        /// </summary>
        public DialogRightsChecker(SOLTEDOR.Communication.Connection.IDeviceConnection connection, byte addressType)
            : this(connection, GetSoltedorDialogAccessrights(addressType))
        {
        }

        private bool IsDialogAllowed(SoltedorDialog dialog)
        {
            // HasFlag is true only when the dialog's MinAccessRights contain every bit of
            // AvailableRights. The zero check is needed because HasFlag(0) is always true, which
            // would otherwise allow every dialog.
            return this.AvailableRights != 0 && dialog.MinAccessRights.HasFlag(this.AvailableRights);
        }
        
        /// <summary>
        /// Liefert die gesetzten Zugriffsberechtigungen abhängig vom Adresstyp des Geräts.
        /// </summary>
        private static SoltedorDialogAccessRightFlags GetSoltedorDialogAccessrights(byte addressType)
        {
            // Starts at no rights, so any byte not matched below returns 0.
            SoltedorDialogAccessRightFlags result = 0;
            switch (addressType)
            {
                case 0x01:
                    result = SoltedorDialogAccessRightFlags.FromMedium;
                    break;
                case 0x80:
                    result = SoltedorDialogAccessRightFlags.FromIol;
                    break;
                case 0x52:
                    result = SoltedorDialogAccessRightFlags.FromConnector;
                    break;
                case 0x90:
                    result = SoltedorDialogAccessRightFlags.FromInternet;
                    break;
            }
            return result;
        }

        public void Dispose()
        {
            // Disposing the checker also disposes the wrapped connection, so that connection must
            // not be reused afterwards.
            this.Connection.Dispose();
            GC.SuppressFinalize(this);
        }

        public void RegisterObserver(ICommunicationObserver observer)
        {
            this.Connection.RegisterObserver(observer);
        }

        /// <summary>
        /// Überprüft, ob mit dem manuell vorgegebenem Dialog der Zieldialog geschickt werden kann.
        /// Falls ja, wird somit der manuelle Dialog geschickt, falls nicht, wird eine UnauthorizedAccessException geworfen.
        /// </summary>
        public SoltedorDialog SendDialog(SoltedorDialog dialog, bool waitForResponse = true)
        {
            if (!this.IsDialogAllowed(dialog))
            {
                // The message carries the held rights, the dialog command as hex and the dialog's
                // runtime type. Nothing reaches the inner connection in this case.
                throw new UnauthorizedAccessException(
                        string.Format("Unauthorized Access, SoltedorDeviceRouting {0} have not the right for SoltedorDialog 0x{1} {2}",
                        this.AvailableRights,
                        SOLTEDOR.HelpFunctions.Tools.TypConvertierungen.ByteToHexString(dialog.Command),
                        dialog.GetType()));
            }
            return this.Connection.SendDialog(dialog, waitForResponse);
        }

        public void UnregisterObserver(ICommunicationObserver observer)
        {
            this.Connection.UnregisterObserver(observer);
        }

        public void Disconnect()
        {
            this.Connection.Disconnect();
        }
    }
}
