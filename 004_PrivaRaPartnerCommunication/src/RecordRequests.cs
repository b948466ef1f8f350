using System;
using System.Xml.Serialization;

namespace PrivaRa.PartnerCommunication
{
	/// <summary>
	/// This is the information sent to IDStore to request the list of fields in use.
	/// </summary>
	[Serializable]
	public class FieldListRequest
	{
		/// <summary>
		/// The unique key issued by PrivaRa.
		/// </summary>
		public string PartnerKey { get; set; }
		/// <summary>
		/// This value is currently unused and will most likely be removed when issues are finalized with PrivaRa.
		/// </summary>
		public string ClientKey { get; set; }
		/// <summary>
		/// The username that has permission to access the field values.
		/// </summary>
		public string Username { get; set; }
		/// <summary>
		/// The password that has permission to access the field values.
		/// </summary>
		public string Password { get; set; }
	}
	/// <summary>
	/// This is the information sent to IDStore to request the fields for a person.
	/// </summary>
	[Serializable]
	public class FieldRequest
	{
		/// <summary>
		/// The unique key issued by PrivaRa.
		/// </summary>
		public string PartnerKey { get; set; }
		/// <summary>
		/// This value is currently unused and will most likely be removed when issues are finalized with PrivaRa.
		/// </summary>
		public string ClientKey { get; set; }
		/// <summary>
		/// The username that has permission to access the field values.
		/// </summary>
		public string Username { get; set; }
		/// <summary>
		/// The password that has permission to access the field values.
		/// </summary>
		public string Password { get; set; }
	}
	/// <summary>
	/// This is the information sent to IDStore to request the field changes.
	/// </summary>
	[Serializable]
	public class DeltaRequest
	{
		/// <summary>
		/// The unique key issued by PrivaRa.
		/// </summary>
		public string PartnerKey { get; set; }
		/// <summary>
		/// This value is currently unused and will most likely be removed when issues are finalized with PrivaRa.
		/// </summary>
		public string ClientKey { get; set; }
		/// <summary>
		/// The username that has permission to access the field values.
		/// </summary>
		public string Username { get; set; }
		/// <summary>
		/// The password that has permission to access the field values.
		/// </summary>
		public string Password { get; set; }
		/// <summary>
		/// The last time we retrieved new data from IDStore (note: this is not used if calling the GetPhoto function
		/// since deltas are not returned).
		/// </summary>
		public string InitialDataVersion { get; set; }
		/// <summary>
		/// The dataVersion returned from the last query. This is to ensure that no data is mistakenly skipped in the event
		/// a load of data is very large (i.e. the last record's modification occurred earlier than some in another batch).
		/// </summary>
		public string LatestDataVersion { get; set; }
		/// <summary>
		/// Determines whether we return deleted record person IDs that are requested. 
		/// </summary>
		public bool GetDeletedRecords { get; set; }
	}
	/// <summary>
	/// This is the information sent to IDStore to request field changes that specifically includes a Photo field.
	/// You can make this Photo field any non-standard IDStore Binary Large Object that may contain things such as
	/// signatures, photos, or fingerprints.
	/// </summary>
	[Serializable]
	public class PhotoDeltaRequest
	{
		/// <summary>
		/// The unique key issued by PrivaRa.
		/// </summary>
		public string PartnerKey { get; set; }
		/// <summary>
		/// This value is currently unused and will most likely be removed when issues are finalized with PrivaRa.
		/// </summary>
		public string ClientKey { get; set; }
		/// <summary>
		/// The username that has permission to access the field values.
		/// </summary>
		public string Username { get; set; }
		/// <summary>
		/// The password that has permission to access the field values.
		/// </summary>
		public string Password { get; set; }
		/// <summary>
		/// The dataVersion returned from the last query. This is to ensure that no data is mistakenly skipped in the event
		/// a load of data is very large (i.e. the last record's modification occurred earlier than some in another batch).
		/// </summary>
		public string LatestDataVersion { get; set; }
		/// <summary>
		/// The field used to store the unique photoID or filename for the person.
		/// This will most likely never change. This is the standard IDStore "Photo" field.
		/// </summary>
		public string PhotoIDField { get; set; }
	}

}
