/*
 * Door group ids in either of two XML forms, <int> or <DoorGroupId> elements.
 */
using System.Collections.Generic;
using System.Xml.Serialization;

namespace ImportExportOSS
{
	public class GroupIds
	{
		#region Properties

		[XmlElement("int")]
		public List<int> Ids { get; set; }

		[XmlElement("DoorGroupId")]
		public List<int> DoorGroupIds { get; set; }

		#endregion
	}
}
