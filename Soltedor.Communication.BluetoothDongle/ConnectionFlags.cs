/*
 * Bit flags for a connection status byte; a link counts as established only when Connected and
 * ConnectionCompleted are set exactly.
 */
using System;
namespace Soltedor.Communication.BluetoothDongle
{
    [Flags]
    public enum ConnectionFlags
    {
        None = 0,
        Connected = 1,
        Encrypted = 2,
        ConnectionCompleted = 4,
        ConnectionChanged = 8,
    }
}
