/*
 * Door description shared by configuration and result XML; several elements accept an alternate
 * name on read, while choice properties that always return one value fix the name used on write.
 */
using System.Linq;
using System.Xml.Serialization;

namespace ImportExportOSS
{
    public class Door
    {
        #region Properties

        [XmlElement("Id", typeof(int?))]
        [XmlElement("DoorId", typeof(int?))]
        [XmlChoiceIdentifier("doorIdChoice")]
        public int? Id { get; set; }

        /// <summary>
        /// Always DoorId, so an id read from &lt;Id&gt; is written back as &lt;DoorId&gt;; the
        /// setter ignores the choice the reader found.
        /// </summary>
        [XmlIgnore]
        public DoorIdChoice doorIdChoice
        {
            get { return DoorIdChoice.DoorId; }
            set { }
        }

        [XmlElement("Name")]
        public string Name { get; set; }

        [XmlElement("Description")]
        public string Description { get; set; }

        [XmlElement("SiteId")]
        public int? SiteId { get; set; }

        [XmlElement("DefaultUnlockTime")]
        public int? DefaultUnlockTime { get; set; }

        [XmlElement("ExtendedUnlockTime")]
        public int? ExtendedUnlockTime { get; set; }

        [XmlElement("manufacturerData", typeof(ManufacturerData))]
        [XmlElement("ManufacturerData", typeof(ManufacturerData))]
        [XmlChoiceIdentifier("manufacturerDataChoice")]
        public ManufacturerData ManufacturerData { get; set; }

        [XmlIgnore()]
        public ManufacturerDataChoice manufacturerDataChoice
        {
            get { return ManufacturerDataChoice.ManufacturerData; }
            set { }
        }

        /// <summary>
        /// Group ids may come under either element name, and the GroupIds object may hold them in
        /// its &lt;int&gt; or its &lt;DoorGroupId&gt; form.
        /// </summary>
        [XmlElement("doorGroupIds", typeof(GroupIds))]
        [XmlElement("DoorGroupIds", typeof(GroupIds))]
        [XmlChoiceIdentifier("doorGroupIdsChoice")]
        public GroupIds Groups { get; set; }


        [XmlIgnore()]
        public DoorGroupIdsChoice doorGroupIdsChoice
        {
            get { return DoorGroupIdsChoice.DoorGroupIds; }
            set { }
        }

        /// <summary>
        /// Prefers Ids when it has entries, else DoorGroupIds: Ids empty and DoorGroupIds [3, 7]
        /// gives ["3", "7"]; null when Groups or the chosen list is null.
        /// </summary>
        public string[] DoorGroupsString
        {
            get
            {
                // The serializer leaves an empty list, not null, for the form that the file does not use.
                return (Groups?.Ids?.Count > 0 ? Groups.Ids : Groups?.DoorGroupIds)?.Select(x => x.ToString()).ToArray();
            }
        }

        #endregion
    }
}
