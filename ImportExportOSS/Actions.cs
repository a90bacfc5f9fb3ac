/*
 * Holds an XML actions document as three lists of door additions, changes and removals, and after
 * deserialization merges them into one Operations sequence through LoadDoorOperation; the header
 * properties are kept out of the XML.
 */
using ImportExportOSS.Entities;
using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace ImportExportOSS
{
    [Serializable()]
    [XmlRoot("Actions", IsNullable = false)]
    public class Actions : IConfiguration
    {
        #region Properties

        [XmlIgnore]
        public String ConfigName { get; set; }

        [XmlIgnore]
        public DateTime Timestamp { get; set; }

        [XmlIgnore]
        public string Version { get; set; }

        [XmlElement("DoorAdd")]
        public List<DoorAdd> DoorAddList { get; set; }

        [XmlElement("DoorChange")]
        public List<DoorChange> DoorChangeList { get; set; }

        [XmlElement("DoorRemove")]
        public List<DoorRemove> DoorRemoveList { get; set; }

        [XmlIgnore]
        public IEnumerable<DoorOperation> Operations { get; private set; }

        #endregion

        #region Methods

        /// <summary>
        /// Must run before Operations is read, since Operations stays null until then; all three
        /// lists must be non-null, because each one is dereferenced for its Count.
        /// </summary>
        public void LoadDoorOperation()
        {
            List<DoorOperation> op = new();
            if (DoorAddList.Count > 0)
            {
                op.AddRange(DoorAddList);
            }

            if (DoorChangeList.Count > 0)
            {
                op.AddRange(DoorChangeList);
            }

            if (DoorRemoveList.Count > 0)
            {
                op.AddRange(DoorRemoveList);
            }

            Operations = op;

            // This is the same list that Operations now holds, so filling Door here also changes
            // what Operations yields; a removal falls back to OldDoor, any other operation to
            // NewDoor, and a Door already given is kept.
            foreach (DoorOperation o in op)
            {
                if (o.Door == null)
                {
                    if (o is DoorRemove)
                    {
                        o.Door = o.OldDoor;
                    }
                    else
                    {      
                        o.Door = o.NewDoor;
                    }
                }
            }
        }
        #endregion
    }
}
