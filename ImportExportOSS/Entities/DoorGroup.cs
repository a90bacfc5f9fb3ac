/*
 * XML shape of a door group and the list wrapper that holds them, read and written by
 * XmlSerializer. `Id` can arrive as either a `DoorGroupId` or an `Id` element. `doorGroupIdChoice`
 * tells the serializer which name to write, and it always answers `DoorGroupId`.
 */
namespace ImportExportOSS.Entities {
    using System.Xml.Serialization;
    using System.Collections.Generic;
    
    
    [System.Xml.Serialization.XmlTypeAttribute(IncludeInSchema=false)]
    public enum DoorGroupIdChoice {
        
        None,
        
        Id,
        
        DoorGroupId,
    }
    
    public partial class DoorGroup {

        /// <summary>
        /// Both element names deserialize into this one property. It is nullable, so a group with
        /// neither element keeps a null id rather than 0.
        /// </summary>
        [System.Xml.Serialization.XmlChoiceIdentifierAttribute("doorGroupIdChoice")]
        [System.Xml.Serialization.XmlElementAttribute("DoorGroupId")]
        [System.Xml.Serialization.XmlElementAttribute("Id")]
        public System.Nullable<int> Id {
            get;
            set;
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public DoorGroupIdChoice doorGroupIdChoice {
            get {
                return DoorGroupIdChoice.DoorGroupId;
            }
            // The empty setter drops the name the reader found, so a file using `Id` is written
            // back as `DoorGroupId`.
            set {
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute("Name")]
        public string Name {
            get;
            set;
        }
        
        [System.Xml.Serialization.XmlElementAttribute("Description")]
        public string Description {
            get;
            set;
        }
        
        [System.Xml.Serialization.XmlElementAttribute("SiteId")]
        public System.Nullable<int> SiteId {
            get;
            set;
        }
    }
    
    public partial class DoorGroups {

        /// <summary>
        /// Each `DoorGroup` child element becomes one list entry, with no extra wrapping element
        /// inside `DoorGroups`.
        /// </summary>
        [System.Xml.Serialization.XmlElementAttribute("DoorGroup")]
        public List<DoorGroup> DoorGroup {
            get;
            set;
        }
    }
}
