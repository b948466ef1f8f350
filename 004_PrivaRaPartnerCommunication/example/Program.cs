// Does the calling program's part: calls FieldRequester as its COM client did, by the first
// argument, and prints the answer or the error's message.
using System;
using PrivaRa.PartnerCommunication;

namespace PartnerExample
{
	static class Program
	{
		static void Main(string[] args)
		{
			IFieldRequester requester = new FieldRequester();
			// Too few arguments raise IndexOutOfRangeException here; like any requester failure,
			// only its message is printed.
			try
			{
				// An empty argument list selects the empty string, which falls to the default case
				// and prints the usage text.
				switch (args.Length > 0 ? args[0] : "")
				{
					case "test":
						// Usage puts the URI before the text, but TestService takes the text
						// first, so the two arguments are passed swapped.
						Console.WriteLine(requester.TestService(args[2], args[1]));
						break;
					case "fieldlist":
						Console.WriteLine(requester.GetFieldList(args[1], args[2], args[3], args[4], args[5]));
						break;
					case "fields":
						Console.WriteLine(requester.GetFields(args[1], args[2], args[3], args[4], args[5]));
						break;
					case "deltas":
						Console.WriteLine(requester.GetDeltas(args[1], args[2], args[3], args[4], args[5], args[6]));
						break;
					case "photos":
						// The photo field comes first, so each later argument sits one place
						// further on than for deltas.
						Console.WriteLine(requester.GetPhotoDeltas(args[1], args[2], args[3], args[4], args[5], args[6], args[7]));
						break;
					default:
						Console.WriteLine("usage: test <uri> <text>\n"
							+ "       fieldlist|fields <user> <password> <uri> <licence file> <partner key>\n"
							+ "       deltas <user> <password> <uri> <licence file> <partner key> <data version>\n"
							+ "       photos <photo field> <user> <password> <uri> <licence file> <partner key> <data version>");
						break;
				}
			}
			catch (Exception ex)
			{
				Console.WriteLine(ex.Message);
			}
		}
	}
}
