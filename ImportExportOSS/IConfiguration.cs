/*
 * Contract for a loaded configuration: name, timestamp and version, lists of add, change and
 * remove operations, a read-only `Operations` sequence and `LoadDoorOperation`.
 */
using System;
using System.Collections.Generic;
using System.Xml.XPath;
using ImportExportOSS.Entities;

namespace ImportExportOSS
{
    public interface IConfiguration
    {
        string ConfigName { get; set; }

        DateTime Timestamp { get; set; }

        string Version { get; set; }


        #region OBSOLETE
        List<DoorAdd> DoorAddList { get; set; }

        List<DoorChange> DoorChangeList { get; set; }

        List<DoorRemove> DoorRemoveList { get; set; }

        IEnumerable<DoorOperation> Operations { get; }
        #endregion

        void LoadDoorOperation();
    }
}
