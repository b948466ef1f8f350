using System.Xml.Serialization;

namespace PrivaRa.PartnerCommunication
{
	/// <summary>
	/// This is the Advanced Encryption Standard object that contains the key and IV used
	/// for encrypting the object package.
	/// </summary>
	public class AESBlock
	{
		/// <summary>
		/// A byte array of the encryption key
		/// </summary>
		public byte[] Key { get; set; }
		/// <summary>
		/// A byte array of the encryption IV
		/// </summary>
		public byte[] IV { get; set; }
		/// <summary>
		/// A base-64 string representing the encrypted object.
		/// </summary>
		public string EncryptedItem { get; set; }
	}
}
