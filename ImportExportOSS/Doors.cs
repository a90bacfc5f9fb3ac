/*
 * Wraps a list of doors, each written as a repeated <Door> element.
 */
using System.Collections.Generic;
using System.Xml.Serialization;

namespace ImportExportOSS
{
    public class Doors
    {
        #region Properties

        [XmlElement("Door")]
        public List<Door> Door { get; set; }
        #endregion
    }
}
