/*
 * Error reported for one door, with optional door and site ids, a numeric code and a message.
 */
using System.Xml.Serialization;

namespace ImportExportOSS
{
	public class Error
	{
		#region Properties

		[XmlElement("DoorId")]
		public int? DoorId { get; set; }

		[XmlElement("SiteId")]
		public int? SiteId { get; set; }

		[XmlElement("ErrorCode")]
		public int ErrorCode { get; set; }

		/// <summary>
		/// Read from either name; always written as &lt;ErrorMessage&gt;.
		/// </summary>
		[XmlElement("ErrorMessage", typeof(string))]
		[XmlElement("Message", typeof(string))]
		[XmlChoiceIdentifier("errorMessageChoice")]
		public string Message { get; set; }

		[XmlIgnore()]
		public ErrorMessageChoice errorMessageChoice
		{
			get { return ErrorMessageChoice.ErrorMessage; }
			set { }
		}

		#endregion
	}
}
