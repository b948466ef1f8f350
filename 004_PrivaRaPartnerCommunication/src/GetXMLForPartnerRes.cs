using System.Runtime.Serialization;

namespace PrivaRa.PartnerCommunication
{
	/// <summary>
	/// This is the information returned warpped in an RSA block from the Registration service.
	/// </summary>
	[DataContract]
	public class GetXMLForPartnerRes
	{
		/// <summary>
		///  This is the encrypted package containing the fields.
		/// </summary>
		[DataMember]
		public string EncryptedXMLResponse { get; set; }
		/// <summary>
		/// A value defining the most recent row that has been modified since the last time the data was queried (i.e. the start row).
		/// </summary>
		[DataMember]
		public string HighestModified { get; set; }
		/// <summary>
		/// A value indicating whether or not there are more rows that match the request that need to be queried.
		/// </summary>
		[DataMember]
		public bool MoreDataAvailable { get; set; }
		/// <summary>
		/// The total number of records returned in this batch.
		/// </summary>
		[DataMember]
		public int NumberRecords { get; set; }
	}

	[DataContract]
	public class GetFieldsForPartnerReq
	{
		[DataMember]
		public string PartnerKey { get; set; }
		[DataMember]
		public string EncryptedFieldRequest { get; set; }
	}

	[DataContract]
	public class GetDeltasForPartnerReq
	{
		[DataMember]
		public string PartnerKey { get; set; }
		[DataMember]
		public string EncryptedDeltaRequest { get; set; }
	}

	[DataContract]
	public class GetPartnerFieldListReq
	{
		[DataMember]
		public string PartnerKey { get; set; }
		[DataMember]
		public string EncryptedFieldListRequest { get; set; }
	}

}
