/*
 * Device access right; it adds no members and forwards its validity window and week model to
 * BassAccessRight.
 */
using System;
using SOLTEDOR.HelpFunctions.Tools;
using SOLTEDOR.Transponders.Interfaces;
using NLog;

namespace SOLTEDOR.Transponders.AccessRight
{

    public class DeviceAccessRight : BassAccessRight
    {
        public DeviceAccessRight(DateTime fromDateTime, DateTime toDateTime, int weekModel)
            : base(fromDateTime, toDateTime, weekModel) { }

    }
}
