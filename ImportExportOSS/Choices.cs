/*
 * Enums that pair with XmlChoiceIdentifier properties. Each lists `None` plus the XML element
 * names one property can be read from. On read, the serializer records which name matched; on
 * write, the value chosen sets the element name.
 */
using System.Xml.Serialization;

namespace ImportExportOSS
{
    /// <summary>
    /// `IncludeInSchema=false` keeps this helper enum out of any schema exported from these types,
    /// so it only steers serialization.
    /// </summary>
    [System.Xml.Serialization.XmlTypeAttribute(IncludeInSchema = false)]
    public enum BatteryStateChoice
    {

        None,

        /// <summary>
        /// Member names must match the element names on the paired property exactly, so renaming a
        /// member changes or breaks which XML element is read or written.
        /// </summary>
        batteryState,

        BatteryState,
    }


    [System.Xml.Serialization.XmlTypeAttribute(IncludeInSchema = false)]
    public enum ConfigNameChoice
    {

        None,

        configName,

        ConfigName,
    }


    [System.Xml.Serialization.XmlTypeAttribute(IncludeInSchema = false)]
    public enum ManufacturerDataChoice
    {

        None,

        manufacturerData,

        ManufacturerData,
    }


    [System.Xml.Serialization.XmlTypeAttribute(IncludeInSchema = false)]
    public enum TimeChoice
    {

        None,

        ProcessedAt,

        TransferTimestamp,
    }

    [System.Xml.Serialization.XmlTypeAttribute(IncludeInSchema = false)]
    public enum ErrorMessageChoice
    {

        None,

        ErrorMessage,

        Message,
    }

    [System.Xml.Serialization.XmlTypeAttribute(IncludeInSchema = false)]
    public enum DoorGroupIdsChoice
    {

        None,

        doorGroupIds,

        DoorGroupIds,
    }


    [System.Xml.Serialization.XmlTypeAttribute(IncludeInSchema = false)]
    public enum SerialChoice
    {

        None,

        serial,

        Serial,
    }


    [System.Xml.Serialization.XmlTypeAttribute(IncludeInSchema = false)]
    public enum DoorIdChoice
    {

        None,

        Id,

        DoorId,
    }
}
