/*
 * XML shape of a site and its list wrapper. `Id` reads from a `SiteId` or `Id` element.
 * `siteIdChoice` always reports `SiteId` and drops the name read, so serialized output always uses
 * `SiteId`.
 */
namespace ImportExportOSS.Entities {
    using System.Xml.Serialization;
    using System.Collections.Generic;
    
    
    [System.Xml.Serialization.XmlTypeAttribute(IncludeInSchema=false)]
    public enum SiteIdChoice {
        
        None,
        
        Id,
        
        SiteId,
    }
    
    public partial class Site {
        
        /// <summary>
        /// Nullable, so a site whose XML has neither element keeps a null `Id`.
        /// </summary>
        [System.Xml.Serialization.XmlChoiceIdentifierAttribute("siteIdChoice")]
        [System.Xml.Serialization.XmlElementAttribute("SiteId")]
        [System.Xml.Serialization.XmlElementAttribute("Id")]
        public System.Nullable<int> Id {
            get;
            set;
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public SiteIdChoice siteIdChoice {
            get {
                return SiteIdChoice.SiteId;
            }
            set {
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute("Name")]
        public string Name {
            get;
            set;
        }
    }
    
    public partial class Sites {
        
        /// <summary>
        /// Each `Site` child element adds one entry, with no inner wrapping element.
        /// </summary>
        [System.Xml.Serialization.XmlElementAttribute("Site")]
        public List<Site> Site {
            get;
            set;
        }
    }
}
