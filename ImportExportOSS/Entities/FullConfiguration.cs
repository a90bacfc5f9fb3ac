/*
 * Two serializable shapes of one full configuration behind a shared interface, so callers can take
 * either. `FullConfigurationXML` is rooted in a fixed XML namespace. `FullConfigurationWEBService`
 * has a root with no namespace. They also differ in the timestamp element name, in `ConfigName`
 * accepting two spellings only in the XML form, and in `Version` being serialized only there.
 */
namespace ImportExportOSS.Entities
{
    using System.Xml.Serialization;
    using System;

    public interface IFullConfiguration
    {
        string ConfigName { get; set; }
        DateTime Timestamp { get; set; }
        string Version { get; set; }
        Sites Sites { get; set; }
        DoorGroups DoorGroups { get; set; }
        Doors Doors { get; set; }
    }

    [Serializable()]
    [System.Xml.Serialization.XmlRootAttribute("FullConfiguration", Namespace = "http://oss-so.com", IsNullable = false)]
    public class FullConfigurationXML : IFullConfiguration
    {
        /// <summary>
        /// Reads from either `ConfigName` or `configName`, and `configNameChoice` decides the name
        /// written.
        /// </summary>
        [XmlChoiceIdentifier("configNameChoice")]
        [XmlElement("ConfigName")]
        [XmlElement("configName")]
        public string ConfigName { get; set; }

        [XmlIgnore]
        public ConfigNameChoice configNameChoice
        {
            get
            {
                return ConfigNameChoice.ConfigName;
            }
            set
            {
                ;
            }
        }
        
        [XmlElement("Timestamp")]
        public DateTime Timestamp
        {
            get;
            set;
        }

        [XmlElement("Version")]
        public string Version
        {
            get;
            set;
        }

        [XmlElement("Sites")]
        public Sites Sites
        {
            get;
            set;
        }

        [XmlElement("DoorGroups")]
        public DoorGroups DoorGroups
        {
            get;
            set;
        }

        [XmlElement("Doors")]
        public Doors Doors
        {
            get;
            set;
        }
    }


    [Serializable()]
    [System.Xml.Serialization.XmlRootAttribute("FullConfiguration", IsNullable = false)]
    public class FullConfigurationWEBService : IFullConfiguration
    {
        [XmlElement("ConfigName")]
        public string ConfigName { get; set; }

        /// <summary>
        /// The element is `TimeStamp` here, unlike `Timestamp` in the XML form. A document carrying
        /// the other spelling leaves this at the `DateTime` default.
        /// </summary>
        [XmlElement("TimeStamp")]
        public DateTime Timestamp
        {
            get;
            set;
        }

        /// <summary>
        /// Ignored by the serializer, so `Version` never appears in web service documents and is
        /// only set in code.
        /// </summary>
        [XmlIgnore]
        public string Version
        {
            get;
            set;
        }

        [XmlElement("Sites")]
        public Sites Sites
        {
            get;
            set;
        }

        [XmlElement("DoorGroups")]
        public DoorGroups DoorGroups
        {
            get;
            set;
        }

        [XmlElement("Doors")]
        public Doors Doors
        {
            get;
            set;
        }
    }
}
