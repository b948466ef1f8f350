using System;
using System.IO;
using System.Runtime.Serialization;
using System.Runtime.Serialization.Formatters.Binary;
using System.Security.Cryptography;

namespace PrivaRa.PartnerCommunication
{
	public static class DecryptionManager
	{
		/// <summary>
		/// Decrypts the license package and converts it to a PartnerLicense object.
		/// </summary>
		/// <param name="EncryptedLicense">A string of the encrypted license.</param>
		/// <param name="private_key">The partner's private key provided in the license file.</param>
		/// <returns>A PartnerLicense object containing the decrypted license.</returns>
		public static PartnerLicense DecryptLicense(string EncryptedLicense, string private_key)
		{
			RSABlock RSAItem;
			using (MemoryStream ms = new MemoryStream(Convert.FromBase64String(EncryptedLicense)))
			{
				BinaryFormatter bf = new BinaryFormatter();
				RSAItem = (RSABlock)bf.Deserialize(ms);
			}

			PartnerLicense output;
			using (MemoryStream ms = new MemoryStream(Convert.FromBase64String(DecryptRSABlock(RSAItem, private_key))))
			{
				BinaryFormatter bf = new BinaryFormatter();
				output = (PartnerLicense)bf.Deserialize(ms);
			}

			return output;
		}

		/// <summary>
		/// Decrypts the field request response packet and returns a string of the fields.
		/// </summary>
		/// <param name="field_response">A string containing an encrypted field response packet.</param>
		/// <param name="private_key">The partner's private key provided in the license file.</param>
		/// <returns>An XML string of the field response information.</returns>
		public static string DecryptFieldResponse(string field_response, string private_key)
		{
			RSABlock RSAItem;
			using (MemoryStream ms = new MemoryStream(Convert.FromBase64String(field_response)))
			{
				BinaryFormatter bf = new BinaryFormatter();
				bf.Binder = new FieldResponseBinder();
				RSAItem = (RSABlock)bf.Deserialize(ms);
			}

			XMLResponse fields_response;
			using (MemoryStream ms = new MemoryStream(Convert.FromBase64String(DecryptRSABlock(RSAItem, private_key))))
			{
				BinaryFormatter bf = new BinaryFormatter();
				bf.Binder = new FieldResponseBinder();
				fields_response = (XMLResponse)bf.Deserialize(ms);
			}

			return fields_response.PartnerFieldsXML;
		}

		/// <summary>
		/// Decrypts the main package string.
		/// </summary>
		/// <param name="RSAItem">The RSA object (temporary object containing the information sent).</param>
		/// <param name="private_key">The partner's private key sent in the licence file.</param>
		/// <returns>A string representing the RSA block's encrypted item (i.e. partner licence object).</returns>
		public static string DecryptRSABlock(RSABlock RSAItem, string private_key)
		{
			string decrypted_string = "";
			AESBlock AESDecryption = new AESBlock();
			AESDecryption.EncryptedItem = RSAItem.EncItem;

			byte[] key_block = Convert.FromBase64String(RSAItem.EncKey);
			byte[] iv_block = Convert.FromBase64String(RSAItem.EncIV);
			using (RSACryptoServiceProvider rsa = new RSACryptoServiceProvider(2048))
			{
				try
				{
					rsa.FromXmlString(private_key);
					AESDecryption.Key = rsa.Decrypt(key_block, true);
					AESDecryption.IV = rsa.Decrypt(iv_block, true);
				}
				finally
				{
					rsa.PersistKeyInCsp = false;
				}
			}

			using (RijndaelManaged RijndaelAlg = new RijndaelManaged())
			{
				RijndaelAlg.BlockSize = 256;
				RijndaelAlg.Key = AESDecryption.Key;
				RijndaelAlg.IV = AESDecryption.IV;

				// Create a decrytor to perform the stream transform.
				ICryptoTransform decryptor = RijndaelAlg.CreateDecryptor(RijndaelAlg.Key, RijndaelAlg.IV);

				// Create the streams used for decryption.
				using (MemoryStream msDecrypt = new MemoryStream(Convert.FromBase64String(AESDecryption.EncryptedItem)))
				{
					using (CryptoStream csDecrypt = new CryptoStream(msDecrypt, decryptor, CryptoStreamMode.Read))
					{

						using (StreamReader srDecrypt = new StreamReader(csDecrypt))
						{
							decrypted_string = srDecrypt.ReadToEnd();
						}

					}
				}
			}
			return decrypted_string;
		}

		/// <summary>
		/// Lets a field response packet, which comes from the network, make only the two types that it is built of.
		/// </summary>
		private class FieldResponseBinder : SerializationBinder
		{
			public override Type BindToType(string assemblyName, string typeName)
			{
				if (typeName == typeof(RSABlock).FullName)
				{
					return typeof(RSABlock);
				}
				if (typeName == typeof(XMLResponse).FullName)
				{
					return typeof(XMLResponse);
				}
				throw new SerializationException("A field response packet cannot hold " + typeName + ".");
			}
		}
	}
}
