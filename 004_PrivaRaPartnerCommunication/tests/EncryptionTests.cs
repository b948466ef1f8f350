/*
 * Checks the round trip between EncryptionManager and DecryptionManager with a 2048-bit RSA key
 * pair: the public key XML encrypts and the private key XML decrypts. EncryptObject yields base64
 * of a BinaryFormatter-serialized RSABlock. DecryptRSABlock turns that block back into base64 of
 * the serialized inner object, while DecryptFieldResponse goes straight to the XML held in an
 * XMLResponse.
 */
using System;
using System.IO;
using System.Runtime.Serialization;
using System.Runtime.Serialization.Formatters.Binary;
using System.Security.Cryptography;
using PrivaRa.PartnerCommunication;
using Xunit;

namespace PrivaRaPartnerCommunication.Tests
{
	public class EncryptionTests
	{
		/// <summary>
		/// xUnit builds a new class instance for each test, so each test gets its own key pair.
		/// </summary>
		readonly RSACryptoServiceProvider _key = new RSACryptoServiceProvider(2048);

		/// <summary>
		/// Undoes the base64 and BinaryFormatter layers that EncryptObject and DecryptRSABlock put
		/// around their results.
		/// </summary>
		static object Deserialize(string Base64)
		{
			using (MemoryStream ms = new MemoryStream(Convert.FromBase64String(Base64)))
			{
				return new BinaryFormatter().Deserialize(ms);
			}
		}

		[Fact]
		public void EncryptObjectThenDecryptRSABlockGivesBackTheObject()
		{
			string packet = EncryptionManager.EncryptObject(new FieldRequest { PartnerKey = "partner", Username = "user" }, _key.ToXmlString(false));

			string item = DecryptionManager.DecryptRSABlock((RSABlock)Deserialize(packet), _key.ToXmlString(true));

			FieldRequest request = (FieldRequest)Deserialize(item);
			Assert.Equal("partner", request.PartnerKey);
			Assert.Equal("user", request.Username);
		}

		[Fact]
		public void DecryptFieldResponseOpensTheResponseForItsKeyOnly()
		{
			string xml = "<PartnerPersonFieldList><PartnerPersonField /></PartnerPersonFieldList>";
			string response = EncryptionManager.EncryptObject(new XMLResponse { PartnerFieldsXML = xml }, _key.ToXmlString(false));

			Assert.Equal(xml, DecryptionManager.DecryptFieldResponse(response, _key.ToXmlString(true)));
			// An unrelated key pair must fail to open the packet; ThrowsAny accepts any
			// CryptographicException subtype, where Throws would need the exact type.
			string wrong_key = new RSACryptoServiceProvider(2048).ToXmlString(true);
			Assert.ThrowsAny<CryptographicException>(() => DecryptionManager.DecryptFieldResponse(response, wrong_key));
		}

		[Fact]
		public void DecryptFieldResponseRefusesAPacketThatHoldsNoResponse()
		{
			// A request in place of the response: the request is not made, so no cast can fail.
			string request = EncryptionManager.EncryptObject(new FieldRequest { PartnerKey = "partner" }, _key.ToXmlString(false));

			Assert.Throws<SerializationException>(() => DecryptionManager.DecryptFieldResponse(request, _key.ToXmlString(true)));
		}
	}
}
