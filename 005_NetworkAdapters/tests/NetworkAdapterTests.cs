/*
 * Checks clsNetworkAdapter against the machine's interfaces as System.Net.NetworkInformation
 * reports them. NetworkConfiguration must run first, then GetItem(i) loads entry i into the
 * adapter's properties.
 */
using System.Linq;
using System.Net.NetworkInformation;
using NetworkAdapters;
using Xunit;

namespace NetworkAdapters.Tests
{
    public class NetworkAdapterTests
    {
        [Fact]
        public void NetworkConfigurationAnswersTheNumberOfEntriesFilled()
        {
            clsNetworkAdapter adapter = new clsNetworkAdapter();
            int count = adapter.NetworkConfiguration();

            // Interfaces without IPv4, such as this machine's ifb0 and ifb1, fill no entry.
            Assert.InRange(count, 1, NetworkInterface.GetAllNetworkInterfaces().Length);
            // Every index below the count must load and give a name.
            Assert.All(Enumerable.Range(0, count), i => Assert.True(adapter.GetItem(i) && adapter.Name != null));
        }

        [Fact]
        public void GetItemFindsTheLoopbackInterface()
        {
            clsNetworkAdapter adapter = new clsNetworkAdapter();
            int count = adapter.NetworkConfiguration();

            // The search stops at the loopback entry, whose fields the adapter then holds.
            Assert.Contains(Enumerable.Range(0, count), i => adapter.GetItem(i) && adapter.IPv4 == "127.0.0.1");
            Assert.Equal("255.0.0.0", adapter.Subnetmask);
            // Name must match the first loopback interface reported by NetworkInterface.
            Assert.Equal(NetworkInterface.GetAllNetworkInterfaces().First(n => n.NetworkInterfaceType == NetworkInterfaceType.Loopback).Name, adapter.Name);
        }

        [Fact]
        public void GetItemOutsideTheListAnswersFalse()
        {
            clsNetworkAdapter adapter = new clsNetworkAdapter();
            int count = adapter.NetworkConfiguration();

            // -1 and count lie just outside the valid range 0 to count-1.
            Assert.False(adapter.GetItem(-1));
            Assert.False(adapter.GetItem(count));
        }
    }
}
