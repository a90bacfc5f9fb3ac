/*
 * Stores the address and time of the device RfCsvDeviceConfigurator last handled, which it uses
 * for its 5-second repeat check.
 */
using System;
using SOLTEDOR.Dialogs;

namespace SyteNo
{
    class WakeupLock
    {
        public SoltedorAddress DeviceAddress { get; set; }
        public DateTime LockingTime { get; set; }
    }
}
