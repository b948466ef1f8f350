/*
 * Exception type thrown when a decrypted licence's partner key differs from the caller's key.
 */
using System;

namespace PrivaRa.PartnerCommunication
{
	public class LicenceException : Exception
	{
		/// <summary>
		/// The message passes unchanged to the base Exception.
		/// </summary>
		public LicenceException(string Message) : base(Message) { }
	}
}
