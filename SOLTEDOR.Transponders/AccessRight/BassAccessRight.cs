/*
 * Holds an access right's validity window and week model, assigned only in the constructor and
 * returned unchanged through the IAccessRight getters; the area and device access right classes
 * derive from it without adding members.
 */
using System;
using SOLTEDOR.HelpFunctions.Tools;
using SOLTEDOR.Transponders.Interfaces;
using NLog;

namespace SOLTEDOR.Transponders.AccessRight
{
    public class BassAccessRight : IAccessRight
    {
        private DateTime fromDateTime;

        private DateTime toDateTime;

        private int weekModel;

        public BassAccessRight(DateTime fromDateTime, DateTime toDateTime, int weekModel)
        {
            this.fromDateTime = fromDateTime;
            this.toDateTime = toDateTime;
            this.weekModel = weekModel;
        }

        public DateTime FromDateTime()
        {
            return fromDateTime;
        }

        public DateTime ToDateTime()
        {
            return toDateTime;
        }

        public int GetWeekModel()
        {
            return weekModel;
        }

        public void Log()
        {
        }
    }
}
