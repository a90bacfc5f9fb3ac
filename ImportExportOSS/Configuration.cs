/*
 * Merges door additions, changes and removals the same way as Actions, but as an XML root in a
 * fixed namespace whose ConfigName, Timestamp and Version are serialized too.
 */
using ImportExportOSS.Entities;
using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace ImportExportOSS
{
    [Serializable()]
    [XmlRoot("Configuration", Namespace = "http://oss-so.com", IsNullable = false)]
    public class Configuration : IConfiguration
    {
        #region Properties

        /// <summary>
        /// Reading accepts either &lt;configName&gt; or &lt;ConfigName&gt;; the choice property
        /// below always answers ConfigName, so writing always emits &lt;ConfigName&gt;.
        /// </summary>
        [XmlElement("configName", typeof(string))]
        [XmlElement("ConfigName", typeof(string))]
        [XmlChoiceIdentifier("configNameChoice")]
        public String ConfigName { get; set; }

        /// <summary>
        /// Its empty setter drops the spelling the reader found, which is what makes writing settle
        /// on one element name.
        /// </summary>
        [XmlIgnore]
        public ConfigNameChoice configNameChoice
        {
            get { return ConfigNameChoice.ConfigName; }
            set { }
        }

        [XmlElement("Timestamp")]
        public DateTime Timestamp { get; set; }

        [XmlElement("Version")]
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
        /// Call after deserialization and before reading Operations; Operations holds additions
        /// first, then changes, then removals, and a null list throws at its Count check.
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

            // As in Actions: an operation given with <NewDoor> or <OldDoor> works on that door.
            foreach (DoorOperation o in op)
                o.Door ??= o is DoorRemove ? o.OldDoor : o.NewDoor;
        }
        #endregion
    }
}
