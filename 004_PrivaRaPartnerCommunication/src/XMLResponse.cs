using System;

namespace PrivaRa.PartnerCommunication
{
	/// <summary>
	/// The XML data package returned by an IDStore service.
	/// </summary>
	[Serializable]
	public class XMLResponse
	{
		/// <summary>
		/// A well-formatted XML data package of the person (or people) and their associated fields.
		/// </summary>
		public string PartnerFieldsXML { get; set; }
	}
}
