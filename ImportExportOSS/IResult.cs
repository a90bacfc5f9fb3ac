/*
 * Contract for a configuration result: name, timestamp and version plus a settable list of
 * per-door results.
 */
namespace ImportExportOSS {
    using System.Xml.Serialization;
    using System.Collections.Generic;
    using System;
    using ImportExportOSS.Entities;


    public interface IResult
    {
        string ConfigName { get; set; }

        DateTime Timestamp { get; set; }

        string Version { get; set; }

        List<DoorResult> DoorResult { get; set; }

    }   
}
