using System;
using System.IO;
using System.Runtime.Serialization.Formatters.Binary;
using System.Security.Cryptography;

namespace PrivaRa.PartnerCommunication
{
	/// <summary>
	/// Handles all of the encryption to create a secure information package to send.
	/// </summary>
	public static class EncryptionManager
	{
		/// <summary>
		/// Encrypts a .NET object and handles storing it and the authentication keys within an RSA container object.
		/// </summary>
		/// <param name="ToEncrypt">An object to be encrypted (this object must be serializable).</param>
		/// <param name="PublicKey">The user's public encryption key in RSA format.</param>
		/// <returns>Returns a string with the information to be sent.</returns>
		public static string EncryptObject(object ToEncrypt, string PublicKey)
		{
			string input = string.Empty;

			using (MemoryStream ms = new MemoryStream())
			{
				BinaryFormatter bf = new BinaryFormatter();
				bf.Serialize(ms, ToEncrypt);
				input = Convert.ToBase64String(ms.ToArray());
			}

			AESBlock AESContainer = new AESBlock();
			using (RijndaelManaged RijndaelAlg = new RijndaelManaged())
			{
				RijndaelAlg.BlockSize = 256;
				RijndaelAlg.GenerateKey();
				RijndaelAlg.GenerateIV();
				AESContainer.Key = RijndaelAlg.Key;
				AESContainer.IV = RijndaelAlg.IV;

				// Create an encryptor to perform the stream transform.
				ICryptoTransform encryptor = RijndaelAlg.CreateEncryptor(AESContainer.Key, AESContainer.IV);
				byte[] encrypted;
				// Create the streams used for encryption.
				using (MemoryStream msEncrypt = new MemoryStream())
				{
					using (CryptoStream csEncrypt = new CryptoStream(msEncrypt, encryptor, CryptoStreamMode.Write))
					{
						using (StreamWriter swEncrypt = new StreamWriter(csEncrypt))
						{
							//Write all data to the stream.
							swEncrypt.Write(input);
						}
						encrypted = msEncrypt.ToArray();
					}
				}

				// Return the encrypted bytes from the memory stream.
				AESContainer.EncryptedItem = Convert.ToBase64String(encrypted);
			}

			RSABlock RSAItem = new RSABlock();
			RSAItem.EncItem = AESContainer.EncryptedItem;

			byte[] encKey; byte[] encIV;
			using (RSACryptoServiceProvider rsa = new RSACryptoServiceProvider(2048))
			{
				try
				{
					// Client encrypting data with public key issued by server
					rsa.FromXmlString(PublicKey);
					encKey = rsa.Encrypt(AESContainer.Key, true);
					encIV = rsa.Encrypt(AESContainer.IV, true);
				}
				finally
				{
					rsa.PersistKeyInCsp = false;
				}
			}

			RSAItem.EncKey = Convert.ToBase64String(encKey);
			RSAItem.EncIV = Convert.ToBase64String(encIV);

			string output = "";
			using (MemoryStream ms = new MemoryStream())
			{
				BinaryFormatter bf = new BinaryFormatter();
				bf.Serialize(ms, RSAItem);
				output = Convert.ToBase64String(ms.ToArray());
			}
			return output;
		}
	}
}
