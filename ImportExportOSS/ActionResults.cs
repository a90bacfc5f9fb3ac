/*
 * Root of an XML results document whose per-door outcomes are written as repeated <Result>
 * elements; ConfigName, Timestamp and Version live only in memory and never reach the XML.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace ImportExportOSS
{
    [Serializable()]
    [XmlRoot("ActionResults", IsNullable = false)]
    public class ActionResults : IResult
    {
        #region Methods

        public ActionResults()
        {
            DoorResult = new List<DoorResult>();
        }
        #endregion

        #region Properties

        [XmlIgnore]
        public String ConfigName { get; set; }

        [XmlIgnore]
        public DateTime Timestamp { get; set; }

        [XmlIgnore]
        public string Version { get; set; }

        [XmlElement("Result")]
        public List<DoorResult> DoorResult { get; set; }
        #endregion
    }
}
