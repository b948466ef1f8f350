// Does the calling program's part: reads the network configuration, then each adapter in turn.
using System;
using NetworkAdapters;

namespace NetworkAdaptersExample
{
    static class Program
    {
        static void Main()
        {
            ifNetworkAdapter adapter = new clsNetworkAdapter();
            // NetworkConfiguration answers the entry count; GetItem(i) loads entry i into Name,
            // IPv4 and the other properties.
            int count = adapter.NetworkConfiguration();
            Console.WriteLine(count + " interfaces");
            for (int i = 0; i < count; i++)
            {
                // Entries that GetItem cannot load are skipped.
                if (adapter.GetItem(i))
                {
                    Console.WriteLine(i + ": " + adapter.Name + " (" + adapter.Desc + ") IPv4 " + adapter.IPv4 + " mask " + adapter.Subnetmask
                        + " gateway " + adapter.Gateway + " DHCP " + adapter.IsDHCPEnabled);
                }
            }
        }
    }
}
