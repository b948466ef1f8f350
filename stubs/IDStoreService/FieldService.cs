// Stand-in for the IDStore partner service, which can't be had here: hosts IFieldService over
// net.tcp at <uri>/PartnerFieldService. TestService echoes the string it is given; the four field
// operations answer the XML of a data file, encrypted with EncryptionManager for the partner's
// public key. It does not read the requests.
using System;
using System.IO;
using System.Linq;
using System.ServiceModel;
using System.Threading;
using System.Xml.Linq;
using PrivaRa.PartnerCommunication;

namespace IDStoreService
{
	[ServiceBehavior(InstanceContextMode = InstanceContextMode.Single)]
	public class FieldService : IFieldService
	{
		string _data_file;
		string _public_key;

		FieldService(string DataFile, string PublicKey)
		{
			_data_file = DataFile;
			_public_key = PublicKey;
		}

		/// <summary>
		/// Opens the service at URI + "/PartnerFieldService" for a data file and an RSA public key XML file.
		/// </summary>
		public static ServiceHost Host(string URI, string DataFile, string PublicKeyFile)
		{
			ServiceHost host = new ServiceHost(new FieldService(DataFile, File.ReadAllText(PublicKeyFile)));
			host.AddServiceEndpoint(typeof(IFieldService), new NetTcpBinding(SecurityMode.None), URI.TrimEnd('/') + "/PartnerFieldService");
			host.Open();
			return host;
		}

		static void Main(string[] args)
		{
			if (args.Length < 3)
			{
				Console.WriteLine("usage: IDStoreService.exe <net.tcp uri> <data file> <partner public key file>");
				return;
			}
			ServiceHost host = Host(args[0], args[1], args[2]);
			Console.WriteLine("IDStore service at " + host.Description.Endpoints[0].Address + "; Ctrl+C stops it.");
			Thread.Sleep(Timeout.Infinite);
		}

		public GetXMLForPartnerRes GetFieldListForPartner(GetPartnerFieldListReq req)
		{
			return _Answer();
		}

		public GetXMLForPartnerRes GetFieldsForPartner(GetFieldsForPartnerReq req)
		{
			return _Answer();
		}

		public GetXMLForPartnerRes GetDeltasForPartner(GetDeltasForPartnerReq req)
		{
			return _Answer();
		}

		public GetXMLForPartnerRes GetPhotoDeltasForPartner(GetDeltasForPartnerReq req)
		{
			return _Answer();
		}

		public string TestService(string TestString)
		{
			return TestString;
		}

		GetXMLForPartnerRes _Answer()
		{
			string xml = File.ReadAllText(_data_file);
			return new GetXMLForPartnerRes
			{
				EncryptedXMLResponse = EncryptionManager.EncryptObject(new XMLResponse { PartnerFieldsXML = xml }, _public_key),
				HighestModified = File.GetLastWriteTime(_data_file).ToString("yyyy-MM-dd HH:mm:ss"),
				MoreDataAvailable = false,
				NumberRecords = XDocument.Parse(xml).Descendants("PartnerPersonField").Count()
			};
		}
	}
}
