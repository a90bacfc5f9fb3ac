/*
 * One door action with its add, change or remove kind, a result status and a message. The three
 * subclasses add no members and only name the kind by type.
 */
namespace ImportExportOSS.Entities
{
    using System.Xml.Serialization;
    using ImportExportOSS.Entities;

    public class DoorOperation
    {
        /// <summary>
        /// Explicit values 0 to 2 fix the numbers these enums convert to and from.
        /// </summary>
        public enum OperationType { DoorAdd = 0, DoorChange = 1, DoorRemove = 2 }
        public enum DoorOperationResult { SUCCESS = 0, WARNING = 1, ERROR = 2 }  

        [XmlElement("ActionId")]
        public string ActionId { get; set; }

        [XmlElement("Door")]
        public Door Door { get; set; }

        [XmlElement("NewDoor")]
        public Door NewDoor { get; set; }

        [XmlElement("OldDoor")]
        public Door OldDoor { get; set; }

        /// <summary>
        /// With no attribute, XmlSerializer still writes these public properties as elements named
        /// after the property.
        /// </summary>
        public OperationType Operation { get; set; }

        public DoorOperationResult Status { get; set; }

        public string GeneralMsgToDisplay { get; set; }
    }

    public class DoorAdd : DoorOperation
    {

    }

    public class DoorChange : DoorOperation
    {

    }

    public class DoorRemove : DoorOperation
    {

    }
}
