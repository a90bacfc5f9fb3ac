/*
 * Manufacturer details of a door: id, names, product data, serial and battery state.
 */
using System.Xml.Serialization;

namespace ImportExportOSS
{
	public class ManufacturerData
	{
		#region Properties
		[XmlElement("ManufacturerId")]
		public int? ManufacturerId { get; set; }

		[XmlElement("ManufacturerName")]
		public string ManufacturerName { get; set; }

		[XmlElement("ManufacturerProductName")]
		public string ManufacturerProductName { get; set; }

		[XmlElement("ManufacturerProductData")]
		public string ManufacturerProductData { get; set; }

		/// <summary>
		/// Serial and BatteryState each accept an upper- or lower-case element name on read; their
		/// choice properties always return the capitalised form, so writing uses &lt;Serial&gt; and
		/// &lt;BatteryState&gt;.
		/// </summary>
		[XmlElement("Serial", typeof(string))]
		[XmlElement("serial", typeof(string))]
		[XmlChoiceIdentifier("serialChoice")]
		public string Serial { get; set; }

		[XmlIgnore()]
		public SerialChoice serialChoice
		{
			get { return SerialChoice.Serial; }
			set { }
		}

		[XmlElement("BatteryState", typeof(string))]
		[XmlElement("batteryState", typeof(string))]
		[XmlChoiceIdentifier("batteryStateChoice")]
		public string BatteryState { get; set; }

		[XmlIgnore()]
		public BatteryStateChoice batteryStateChoice
		{
			get { return BatteryStateChoice.BatteryState; }
			set { }
		}

		#endregion
	}
}
