using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Security.Permissions;
using System.Xml;
using System.Xml.Linq;
using System.Text;

namespace PrivaRa.PartnerCommunication {

	/// <summary>
	/// This manager runs in the event that the developer wants to call the IDStore Comms library via a .NET language directly.
	/// Otherwise, the FieldRequester COM callable wrapper will provide access more easily from environments such as VB6.
	/// </summary>
	public static class FieldRequestManager {

		/// <summary>
		/// Returns a complete list of fields in use by this instance of IDStore.
		/// </summary>
		/// <param name="Username">The username of the IDStore user that is permitting access to partners.</param>
		/// <param name="Password">The password of the IDStore user.</param>
		/// <param name="IDStoreServiceURI">The URI to the IDStore service that is hosting partner communications.
		///  The URI provided in the partner licence file should be used.</param>
		/// <param name="LicenseFileLocation">The file path to the partner licence file provided by PrivaRa.</param>
		/// <param name="PartnerKey">The unique key provided to you by PrivaRa.</param>
		/// <returns>An XML string of all the field names in use by IDStore. Note: this does not include
		/// standard IDStore fields.</returns>
		public static string GetFieldList(string Username, string Password, string IDStoreServiceURI, string LicenseFileLocation, string PartnerKey)
		{
			try
			{
				PartnerFieldClient client = new PartnerFieldClient(IDStoreServiceURI);
				PartnerLicense license = DecryptionManager.DecryptLicense(File.ReadAllText(LicenseFileLocation), _private_key);
				if (PartnerKey != license.PartnerKey)
				{
					throw new LicenceException("Your licence is not valid for your partner key.");
				}
				string request = EncryptionManager.EncryptObject(new FieldListRequest
					{
						PartnerKey = license.PartnerKey,
						ClientKey = license.ClientKey,
						Username = Username,
						Password = Password
					}, license.PrivateKey);

				return DecryptionManager.DecryptFieldResponse(client.GetFieldListForPartner(new GetPartnerFieldListReq
					{
						EncryptedFieldListRequest = request,
						PartnerKey = license.PartnerKey
					}).EncryptedXMLResponse, license.PrivateKey);
			}
			catch (Exception ex)
			{
				LogMessage(ex.Message + " +++ " + ex.StackTrace);
				throw ex;
			}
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
		public static string GetFields(string Username, string Password, string IDStoreServiceURI, string LicenseFileLocation, string PartnerKey)
		{
			try
			{
				PartnerFieldClient client = new PartnerFieldClient(IDStoreServiceURI);
				PartnerLicense license = DecryptionManager.DecryptLicense(File.ReadAllText(LicenseFileLocation), _private_key);
				if (PartnerKey != license.PartnerKey)
				{
					throw new LicenceException("Your licence is not valid for your partner key.");
				}

				string request = EncryptionManager.EncryptObject(new FieldRequest
				{
					PartnerKey = license.PartnerKey,
					ClientKey = license.ClientKey,
					Username = Username,
					Password = Password
				}, license.PrivateKey);

				GetXMLForPartnerRes result = client.GetFieldsForPartner(new GetFieldsForPartnerReq
				{
					EncryptedFieldRequest = request,
					PartnerKey = license.PartnerKey
				});

				List<string> all_fields = new List<string>();
				var fields = DecryptionManager.DecryptFieldResponse(result.EncryptedXMLResponse, license.PrivateKey);

				all_fields.Add(fields);
				string dataVersion = result.HighestModified;

				var more = result.MoreDataAvailable;
				if (more)
				{
					int count = result.NumberRecords;
					while (more && count < max_records_returned)
					{

						string next_request = EncryptionManager.EncryptObject(new DeltaRequest
						{
							PartnerKey = license.PartnerKey,
							ClientKey = license.ClientKey,
							Username = Username,
							Password = Password,
							InitialDataVersion = "0",
							LatestDataVersion = dataVersion,
							GetDeletedRecords = false
						}, license.PrivateKey);

						GetXMLForPartnerRes next_result = client.GetDeltasForPartner(new GetDeltasForPartnerReq
						{
							EncryptedDeltaRequest = next_request,
							PartnerKey = license.PartnerKey
						});

						more = next_result.MoreDataAvailable;
						dataVersion = next_result.HighestModified;
						count += next_result.NumberRecords;
						string next_fields = DecryptionManager.DecryptFieldResponse(next_result.EncryptedXMLResponse, license.PrivateKey);
						all_fields.Add(next_fields);
					}
				}

				XElement root = new XElement("PartnerPersonFieldList");
				XElement version = new XElement("DataVersion", dataVersion);
				XElement more_data = new XElement("MoreData", more.ToString());
				List<XElement> person_fields = new List<XElement>();
				List<string> person_ids = new List<string>();

				foreach (string f in all_fields)
				{
					using (MemoryStream ms = new MemoryStream(Encoding.UTF8.GetBytes(f)))
					{
						using (XmlTextReader reader = new XmlTextReader(ms))
						{
							reader.MoveToContent();
							reader.Read();
							while (!reader.EOF)
							{
								if (reader.NodeType == XmlNodeType.Element)
								{
									switch (reader.Name)
									{
										case "PartnerPersonField":
											XElement element = (XElement)XNode.ReadFrom(reader);
											person_fields.Add(element);
											continue;
										case "RemovedPersonIDs":
											reader.Read();
											if (!string.IsNullOrWhiteSpace(reader.Value))
											{
												person_ids.AddRange(reader.Value.Split(','));
												continue;
											}
											break;
										default:
											reader.Read();
											continue;
									}
									reader.Read();
								}
								else
								{
									reader.Read();
								}
							}
						}
					}
				}
				root.Add(version);
				root.Add(more_data);
				root.Add(person_fields);

				return new XDocument(root).ToString(SaveOptions.DisableFormatting);
			}
			catch (Exception ex)
			{
				LogMessage(ex.Message + " +++ " + ex.StackTrace);
				throw ex;
			}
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
		public static string GetDeltas(string Username, string Password, string IDStoreServiceURI, string LicenseFileLocation, string PartnerKey, string LatestDataVersion)
		{
			try
			{
				string initialVersion = LatestDataVersion;

				PartnerFieldClient client = new PartnerFieldClient(IDStoreServiceURI);
				PartnerLicense license = DecryptionManager.DecryptLicense(File.ReadAllText(LicenseFileLocation), _private_key);
				if (PartnerKey != license.PartnerKey)
				{
					throw new LicenceException("Your licence is not valid for your partner key.");
				}

				string request = EncryptionManager.EncryptObject(new DeltaRequest
				{
					PartnerKey = license.PartnerKey,
					ClientKey = license.ClientKey,
					Username = Username,
					Password = Password,
					InitialDataVersion = initialVersion,
					LatestDataVersion = LatestDataVersion,
					GetDeletedRecords = true
				}, license.PrivateKey);

				GetXMLForPartnerRes result = client.GetDeltasForPartner(new GetDeltasForPartnerReq
				{
					EncryptedDeltaRequest = request,
					PartnerKey = license.PartnerKey
				});

				List<string> all_fields = new List<string>();
				var fields = DecryptionManager.DecryptFieldResponse(result.EncryptedXMLResponse, license.PrivateKey);

				all_fields.Add(fields);
				string dataVersion = result.HighestModified;

				var more = result.MoreDataAvailable;
				if (more)
				{
					int count = result.NumberRecords;
					while (more && count < max_records_returned)
					{

						string next_request = EncryptionManager.EncryptObject(new DeltaRequest
						{
							PartnerKey = license.PartnerKey,
							ClientKey = license.ClientKey,
							Username = Username,
							Password = Password,
							InitialDataVersion = initialVersion,
							LatestDataVersion = dataVersion,
							GetDeletedRecords = true
						}, license.PrivateKey);

						GetXMLForPartnerRes next_result = client.GetDeltasForPartner(new GetDeltasForPartnerReq
						{
							EncryptedDeltaRequest = next_request,
							PartnerKey = license.PartnerKey
						});

						more = next_result.MoreDataAvailable;
						count += next_result.NumberRecords;
						string next_fields = DecryptionManager.DecryptFieldResponse(next_result.EncryptedXMLResponse, license.PrivateKey);
						all_fields.Add(next_fields);
						dataVersion = next_result.HighestModified;
					}
				}

				XElement root = new XElement("PartnerPersonFieldList");
				XElement version = new XElement("DataVersion", dataVersion);
				XElement more_data = new XElement("MoreData", more.ToString());
				List<XElement> person_fields = new List<XElement>();
				List<string> person_ids = new List<string>();
				foreach (string f in all_fields)
				{
					using (MemoryStream ms = new MemoryStream(Encoding.UTF8.GetBytes(f)))
					{
						using (XmlTextReader reader = new XmlTextReader(ms))
						{
							reader.MoveToContent();
							reader.Read();
							while (!reader.EOF)
							{
								if (reader.NodeType == XmlNodeType.Element)
								{
									switch (reader.Name)
									{
										case "PartnerPersonField":
											XElement element = (XElement)XNode.ReadFrom(reader);
											person_fields.Add(element);
											continue;
										case "RemovedPersonIDs":
											reader.Read();
											if (!string.IsNullOrWhiteSpace(reader.Value))
											{
												person_ids.AddRange(reader.Value.Split(','));
												continue;
											}
											break;
										default:
											reader.Read();
											continue;
									}
									reader.Read();
								}
								else
								{
									reader.Read();
								}
							}
						}
					}
				}
				root.Add(version);
				root.Add(more_data);
				root.Add(person_fields);
				
				person_ids = person_ids.Distinct().Where(s => !string.IsNullOrWhiteSpace(s)).ToList();

				if (person_ids != null && person_ids.Any())
				{
					root.Add(new XElement("RemovedPersonIDs", string.Join(",", person_ids.ToArray())));
				}
				else
				{
					root.Add(new XElement("RemovedPersonIDs"));
				}
				return new XDocument(root).ToString(SaveOptions.DisableFormatting);
			}
			catch (Exception ex)
			{
				LogMessage(ex.Message + " +++ " + ex.StackTrace);
				throw ex;
			}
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
		public static string GetPhotoDeltas(string PhotoIDField, string Username, string Password, string IDStoreServiceURI, string LicenseFileLocation, string PartnerKey, string LatestDataVersion)
		{
			try
			{
				PartnerFieldClient client = new PartnerFieldClient(IDStoreServiceURI);
				PartnerLicense license = DecryptionManager.DecryptLicense(File.ReadAllText(LicenseFileLocation), _private_key);
				if (PartnerKey != license.PartnerKey)
				{
					throw new LicenceException("Your licence is not valid for your partner key.");
				}

				string request = EncryptionManager.EncryptObject(new PhotoDeltaRequest
				{
					PartnerKey = license.PartnerKey,
					ClientKey = license.ClientKey,
					Username = Username,
					Password = Password,
					LatestDataVersion = LatestDataVersion,
					PhotoIDField = PhotoIDField
				}, license.PrivateKey);

				GetXMLForPartnerRes result = client.GetPhotoDeltasForPartner(new GetDeltasForPartnerReq
				{
					EncryptedDeltaRequest = request,
					PartnerKey = license.PartnerKey
				});

				List<string> all_fields = new List<string>();
				var fields = DecryptionManager.DecryptFieldResponse(result.EncryptedXMLResponse, license.PrivateKey);

				all_fields.Add(fields);
				string dataVersion = result.HighestModified;

				var more = result.MoreDataAvailable;
				if (more)
				{
					int count = result.NumberRecords;
					while (more && count < max_records_returned)
					{

						string next_request = EncryptionManager.EncryptObject(new PhotoDeltaRequest
						{
							PartnerKey = license.PartnerKey,
							ClientKey = license.ClientKey,
							Username = Username,
							Password = Password,
							LatestDataVersion = dataVersion,
							PhotoIDField = PhotoIDField
						}, license.PrivateKey);

						GetXMLForPartnerRes next_result = client.GetPhotoDeltasForPartner(new GetDeltasForPartnerReq
						{
							EncryptedDeltaRequest = next_request,
							PartnerKey = license.PartnerKey
						});

						more = next_result.MoreDataAvailable;
						count += next_result.NumberRecords;
						string next_fields = DecryptionManager.DecryptFieldResponse(next_result.EncryptedXMLResponse, license.PrivateKey);
						all_fields.Add(next_fields);
						dataVersion = next_result.HighestModified;
					}
				}

				XElement root = new XElement("PartnerPersonFieldList");
				XElement version = new XElement("DataVersion", dataVersion);
				XElement more_data = new XElement("MoreData", more.ToString());
				List<XElement> person_fields = new List<XElement>();
				foreach (string f in all_fields)
				{
					using (MemoryStream ms = new MemoryStream(Encoding.UTF8.GetBytes(f)))
					{
						using (XmlTextReader reader = new XmlTextReader(ms))
						{
							reader.MoveToContent();
							reader.Read();
							while (!reader.EOF)
							{
								if (reader.NodeType == XmlNodeType.Element)
								{
									switch (reader.Name)
									{
										case "PartnerPersonField":
											XElement element = (XElement)XNode.ReadFrom(reader);
											person_fields.Add(element);
											break;
										default:
											reader.Read();
											break;
									}
								}
								else
								{
									reader.Read();
								}
							}
						}
					}
				}
				root.Add(version);
				root.Add(more_data);
				root.Add(person_fields);

				return new XDocument(root).ToString(SaveOptions.DisableFormatting);
			}
			catch (Exception ex)
			{
				LogMessage(ex.Message + " +++ " + ex.StackTrace);
				throw ex;
			}
		}

		/// <summary>
		/// Provides a Service connectivity test.
		/// </summary>
		/// <param name="TestString">The string that will be echoed back to the caller</param>
		/// <param name="IDStoreServiceURI">The URI the service is running on. This is typically found within the
		/// licence file provided by PrivaRa.</param>
		/// <returns>Returns "Service is active!" string if the service is contactable.</returns>
		public static string TestService(string TestString, string IDStoreServiceURI)
		{
			PartnerFieldClient client = new PartnerFieldClient(IDStoreServiceURI);
			return client.TestService(TestString);
		}

		private const int max_records_returned = 5000;

		private static string _private_key = "RSA_PRIVATE_KEY_XML_PLACEHOLDER";

		/// <summary>
		/// This is where any comms related exceptions will be logged. You can read this from an installation directory
		/// or somewhere else that IDStore cannot write to, as IDStore will be unable to write to the path specified here.
		/// </summary>
		private static string Log_Location = Path.Combine(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "IDStore"), "Logging");
		private static string Log_File = Path.Combine(Log_Location, "PartnerCommsLog.txt");

		/// <summary>
		/// Logs exceptions to a file so that they can be passed onto PrivaRa for debugging purposes.
		/// </summary>
		/// <param name="Message">The exception to log</param>
		private static void LogMessage(string Message)
		{
			Message = DateTime.UtcNow.ToString("yyyy-MM-dd HH:mm:ss") + Message;
			if (!Directory.Exists(Log_Location))
			{
				Directory.CreateDirectory(Log_Location);
			}
			if (!File.Exists(Log_File))
			{
				File.Create(Log_File).Close();
			}
			File.AppendAllText(Log_File, Message + "\n\n");
		}
	}
}
