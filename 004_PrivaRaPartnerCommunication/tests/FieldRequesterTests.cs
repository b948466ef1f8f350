/*
 * Runs FieldRequester and PartnerFieldClient over net.tcp against an IDStoreService FieldService
 * on a loopback port. The service answers a temp data file encrypted with the test's public key.
 * The constructor writes the data and key files, picks a port and opens the host, and Dispose
 * closes it, so each test has its own host. The licence test then reads the shared partner log
 * file to see how the refusal was recorded.
 */
using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Security.Cryptography;
using System.ServiceModel;
using IDStoreService;
using PrivaRa.PartnerCommunication;
using Xunit;

namespace PrivaRaPartnerCommunication.Tests
{
	/// <summary>
	/// Each test has the IDStore service stand-in on a free loopback port, answering a data file
	/// encrypted for the test's own key.
	/// </summary>
	public class FieldRequesterTests : IDisposable
	{
		readonly RSACryptoServiceProvider _key = new RSACryptoServiceProvider(2048);
		readonly string _dir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
		readonly string _xml = "<PartnerPersonFieldList><PartnerPersonField PersonID=\"7\" /></PartnerPersonFieldList>";
		readonly string _uri;
		readonly ServiceHost _host;

		public FieldRequesterTests()
		{
			Directory.CreateDirectory(_dir);
			File.WriteAllText(Path.Combine(_dir, "fields.xml"), _xml);
			File.WriteAllText(Path.Combine(_dir, "partner.key"), _key.ToXmlString(false));
			// Port 0 makes the system choose a free port; the listener is stopped at once so the
			// service host can bind that port.
			TcpListener listener = new TcpListener(IPAddress.Loopback, 0);
			listener.Start();
			_uri = "net.tcp://localhost:" + ((IPEndPoint)listener.LocalEndpoint).Port + "/";
			listener.Stop();
			_host = FieldService.Host(_uri, Path.Combine(_dir, "fields.xml"), Path.Combine(_dir, "partner.key"));
		}

		public void Dispose()
		{
			// Closing the host frees the port and ends the service before the next test's host
			// opens.
			_host.Close();
		}

		[Fact]
		public void TestServiceReachesTheServiceAndComesBack()
		{
			Assert.Equal("ping", new FieldRequester().TestService("ping", _uri));
		}

		[Fact]
		public void GetFieldsForPartnerAnswersTheDataForThePartnersKey()
		{
			GetXMLForPartnerRes result = new PartnerFieldClient(_uri).GetFieldsForPartner(new GetFieldsForPartnerReq { PartnerKey = "partner" });

			Assert.Equal(_xml, DecryptionManager.DecryptFieldResponse(result.EncryptedXMLResponse, _key.ToXmlString(true)));
		}

		[Fact]
		public void GetFieldListRefusesTheLicenceFileAndLogsWhy()
		{
			string licence = Path.Combine(_dir, "partner.licence");
			// The licence is encrypted the same way as responses; GetFieldList must reject it, and
			// any exception type counts.
			File.WriteAllText(licence, EncryptionManager.EncryptObject(new PartnerLicense
				{
					PartnerKey = "partner",
					ClientKey = "client",
					PrivateKey = _key.ToXmlString(true)
				}, _key.ToXmlString(false)));

			Exception refusal = Assert.ThrowsAny<Exception>(() => new FieldRequester().GetFieldList("user", "password", _uri, licence, "partner"));

			string log = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "IDStore", "Logging", "PartnerCommsLog.txt");
			string text = File.ReadAllText(log);
			// A log entry is the message followed by " +++ " and ends at a blank line; LastIndexOf
			// finds this run's entry. If no blank line follows, IndexOf gives -1 and Substring
			// throws, failing the test.
			int at = text.LastIndexOf(refusal.Message + " +++ ");
			Assert.True(at >= 0);
			Assert.Contains("DecryptionManager.DecryptLicense", text.Substring(at, text.IndexOf("\n\n", at) - at));
		}
	}
}
