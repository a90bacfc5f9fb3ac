/*
 * XML result root in the same namespace as Configuration; unlike ActionResults it serializes
 * ConfigName, Timestamp and Version and writes each door outcome as <DoorResult>.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace ImportExportOSS
{
    [Serializable()]
    [XmlRoot("ConfigurationResult", Namespace = "http://oss-so.com", IsNullable = false)]
    public class ConfigurationResult : IResult
    {
        #region Methods

        /// <summary>
        /// The list starts empty so results can be added at once, with no null check.
        /// </summary>
        public ConfigurationResult()
        {
            DoorResult = new List<DoorResult>();
        }
        #endregion

        #region Properties
        [XmlElement("ConfigName")]
        public String ConfigName { get; set; }

        [XmlElement("Timestamp")]
        public DateTime Timestamp { get; set; }

        [XmlElement("Version")]
        public string Version { get; set; }

        [XmlElement("DoorResult")]
        public List<DoorResult> DoorResult { get; set; }
        #endregion
    }
}
