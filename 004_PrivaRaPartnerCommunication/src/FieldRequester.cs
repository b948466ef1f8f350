using System;
using System.Runtime.InteropServices;

namespace PrivaRa.PartnerCommunication {

	/// <summary>
	/// This class implements the IFieldRequester interface to allow IDStore to present PrivaRa
	/// data to a partner. Using these functions you can request a complete list of fields currently
	/// in use by IDStore, request the current fields for a person or people, or request the fields that
	/// have been added or modified since you last queried IDStore.
	/// </summary>
	[ClassInterface(ClassInterfaceType.None)]
	[Guid("ce7ed7bd-e6b1-4c61-9da3-9041eae05b3d")]
	[ComDefaultInterface(typeof(IFieldRequester))]
	public class FieldRequester : IFieldRequester 
	{
		/// <summary>
		///  Returns a complete list of fields in use by this instance of IDStore.
		/// </summary>
		/// <param name="Username">The username of the IDStore user that is permitting access to partners.</param>
		/// <param name="Password">The password of the IDStore user.</param>
		/// <param name="IDStoreServiceURI">The URI to the IDStore service that is hosting partner communications.
		///  The URI provided in the partner licence file should be used.</param>
		/// <param name="LicenseFileLocation">The file path to the partner licence file provided by PrivaRa.</param>
		/// <param name="PartnerKey">The unique key provided to you by PrivaRa.</param>
		/// <returns>An XML string of all the field names in use by IDStore. Note: this does not include
		/// standard IDStore fields.</returns>
		public string GetFieldList(string Username, string Password, string IDStoreServiceURI, string LicenseFileLocation, string PartnerKey)
		{
			return FieldRequestManager.GetFieldList(Username, Password, IDStoreServiceURI, LicenseFileLocation, PartnerKey);
		}

		/// <summary>
		/// Returns all the fields for all the people in IDStore.
		/// </summary>
		/// <param name="Username">The username of the IDStore user that is permitting access to partners.</param>
		/// <param name="Password">The password of the IDStore user.</param>
		/// <param name="IDStoreServiceURI">The URI to the IDStore service that is hosting partner communications.
		///  The URI provided in the partner licence file should be used.</param>
		/// <param name="LicenseFileLocation">The file path to the partner licence file provided by PrivaRa.</param>
		/// <param name="PartnerKey">The unique key provided to you by PrivaRa.</param>
		/// <returns>Returns a string of all the fields for all the people in IDStore
		/// (this can be a lot of data although we respond with a maximum of 5000 records per call).
		/// Note: Standard IDStore fields are not returned.</returns>
		public string GetFields(string Username, string Password, string IDStoreServiceURI, string LicenseFileLocation, string PartnerKey)
		{
			return FieldRequestManager.GetFields(Username, Password, IDStoreServiceURI, LicenseFileLocation, PartnerKey);
		}

		/// <summary>
		/// Retrieves all the fields created or modified since you last queried the IDStore server.
		/// </summary>
		/// <param name="Username">The username of the IDStore user that is permitting access to partners.</param>
		/// <param name="Password">The password of the IDStore user.</param>
		/// <param name="IDStoreServiceURI">The URI to the IDStore service that is hosting partner communications.
		///  The URI provided in the partner licence file should be used.</param>
		/// <param name="LicenseFileLocation">The file path to the partner licence file provided by PrivaRa.</param>
		/// <param name="PartnerKey">The unique key provided to you by PrivaRa.</param>
		/// <param name="LatestDataVersion">The last time you queried the server for data in "yyyy-mm-dd HH:MM:ss" format.</param>
		/// <returns>Returns a string of all the fields for people that have been created or modified
		/// since the last time you queried the server. Note that individual modified fields are returned,
		/// not only newly created people or entire records if changed. There can also be a large volume of information
		/// in initial delta queries. A maximum of 5000 records are returned per query.</returns>
		public string GetDeltas(string Username, string Password, string IDStoreServiceURI, string LicenseFileLocation, string PartnerKey, string LatestDataVersion)
		{
			return FieldRequestManager.GetDeltas(Username, Password, IDStoreServiceURI, LicenseFileLocation, PartnerKey, LatestDataVersion);
		}

		/// <summary>
		/// Returns the photos and other non-text fields for people who have been changed or added since the last time 
		/// you queried the server.
		/// </summary>
		/// <param name="PhotoIDField">The field used to store the unique photoID or filename for the person.
		/// This will most likely never change. This is the standard IDStore "Photo" field.</param>
		/// <param name="Username">The username of the IDStore user that is permitting access to partners.</param>
		/// <param name="Password">The password of the IDStore user.</param>
		/// <param name="IDStoreServiceURI">The URI to the IDStore service that is hosting partner communications.
		///  The URI provided in the partner licence file should be used.</param>
		/// <param name="LicenseFileLocation">The file path to the partner licence file provided by PrivaRa.</param>
		/// <param name="PartnerKey">The unique key provided to you by PrivaRa.</param>
		/// <param name="LatestDataVersion">The last time you queried the server for data in "yyyy-mm-dd HH:MM:ss" format.</param>
		/// <returns>A string of field data containing all the changes to photos (or other non-text fields) since the
		/// LatestDataVersion.</returns>
		public string GetPhotoDeltas(string PhotoIDField, string Username, string Password, string IDStoreServiceURI, string LicenseFileLocation, string PartnerKey, string LatestDataVersion)
		{
			return FieldRequestManager.GetPhotoDeltas(PhotoIDField, Username, Password, IDStoreServiceURI, LicenseFileLocation,
				PartnerKey, LatestDataVersion);
		}

		/// <summary>
		/// Provides a Service connectivity test.
		/// </summary>
		/// <param name="TestString">The string that will be echoed back to the caller</param>
		/// <param name="IDStoreServiceURI">The URI the service is running on. This is typically found within the
		/// licence file provided by PrivaRa.</param>
		/// <returns>Returns "Service is active!" string if the service is contactable.</returns>
		public string TestService(string TestString, string IDStoreServiceURI) {
			return FieldRequestManager.TestService(TestString, IDStoreServiceURI);
		}
	}
}
