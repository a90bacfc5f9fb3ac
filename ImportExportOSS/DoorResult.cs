/*
 * Outcome of one door operation, carrying the action id, a time, the door and any error.
 */
using System;
using System.Xml.Serialization;

namespace ImportExportOSS
{
    public class DoorResult
    {
        #region Properties

        [XmlElement("ActionId")]
        public String ActionId { get; set; }

        [XmlElement("ProcessedAt")]
        [XmlElement("TransferTimestamp")]
        [XmlChoiceIdentifier("timeChoice")]
        public DateTime TransferTimestamp { get; set; }

        /// <summary>
        /// Writes the time as &lt;ProcessedAt&gt; when Processed has text, else as
        /// &lt;TransferTimestamp&gt;; when a read sets it to TransferTimestamp, the setter clears
        /// Processed.
        /// </summary>
        [XmlIgnore()]
        public TimeChoice timeChoice
        {
            get
            {
                return (String.IsNullOrEmpty(Processed)) ? TimeChoice.TransferTimestamp : TimeChoice.ProcessedAt;
            }
            set
            {
                if (value == TimeChoice.TransferTimestamp)
                {
                    Processed = null;
                }
            }
        }

        [XmlElement("Processed")]
        public string Processed { get; set; }
        public Door Door { get; set; }
        public Error Error { get; set; }
        #endregion
    }
}
