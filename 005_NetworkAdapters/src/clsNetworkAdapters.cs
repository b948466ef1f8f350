/*
 * Collects a snapshot of the machine's IPv4-capable network adapters and exposes it to COM clients
 * one entry at a time. NetworkConfiguration enumerates the interfaces into a static array and
 * returns how many entries it kept. GetItem then copies the entry at a given index into the
 * instance properties, which the caller reads. The array is shared by every instance, so a refresh
 * through any instance changes what all of them see. GetItem returns false until
 * NetworkConfiguration has filled the array.
 */
using System;
using System.Net.NetworkInformation;
using System.Runtime.InteropServices;

namespace NetworkAdapters
{
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface ifNetworkAdapter
    {
        [DispId(1)]
        bool GetItem(int index);
        [DispId(2)]
        int NetworkConfiguration();

        [DispId(3)]
        string Name { get; set; }
        [DispId(4)]
        string Desc { get; set; }
        [DispId(5)]
        string IPv4 { get; set; }
        [DispId(6)]
        string Subnetmask { get; set; }
        [DispId(7)]
        string Gateway { get; set; }
        [DispId(8)]
        bool IsDHCPEnabled { get; set; }

    }

    /// <summary>
    /// With no class interface generated, COM clients reach this class only through the dispatch
    /// ids of ifNetworkAdapter.
    /// </summary>
    [ClassInterface(ClassInterfaceType.None)]
    public class clsNetworkAdapter : ifNetworkAdapter
    {

        /// <summary>
        /// One adapter's values. IPv4 and subnetmask stay null when no IPv4 unicast address is
        /// found, and gateway stays null when no IPv4 gateway is found.
        /// </summary>
        private struct NetworkAdapter
        {
            public string name;
            public string desc;
            public string IPv4;
            public Boolean isDHCPEnabled;
            public string subnetmask;
            public string gateway;
        }

        static NetworkAdapter [ ] NetworkAdapterList;

        /// <summary>
        /// These properties hold copies of the entry last selected by GetItem, so setting them does
        /// not change the shared array.
        /// </summary>
        public string Name { get; set; }

        public string Desc { get; set; }

        public string IPv4 {get; set; }

        public string Subnetmask { get; set; }

        public string Gateway { get; set; }

        public bool IsDHCPEnabled {get; set; }


        /// <summary>
        /// Copies one entry into the properties and returns true. A null array, an index that fails
        /// the length check, or an index that makes the array access throw all give false, and in
        /// each of those cases the properties keep their previous values.
        /// </summary>
        public bool GetItem(int index)
        {

            try
            {
                if (NetworkAdapterList != null)
                {

                    if (NetworkAdapterList.Length < index)
                    {
                        return false;
                    }

                   

                    Name = NetworkAdapterList[index].name;
                    Desc = NetworkAdapterList[index].desc;
                    IPv4 = NetworkAdapterList[index].IPv4;
                    Subnetmask = NetworkAdapterList[index].subnetmask;
                    Gateway = NetworkAdapterList[index].gateway;
                    IsDHCPEnabled = NetworkAdapterList[index].isDHCPEnabled;

                    return true;
                }

            }catch(Exception)
            {
               
            }

            return false;
            
        }

        public int NetworkConfiguration()
        {
            try
            {

                NetworkInterface[] NetworkInterfaces = NetworkInterface.GetAllNetworkInterfaces();
                int counter = 0;

                if (NetworkInterfaces.Length > 0)
                {

                    // Sized for every interface, but counter packs only the IPv4 ones at the
                    // front, and the trailing slots are cut off below.
                    NetworkAdapterList = new NetworkAdapter[NetworkInterfaces.Length];

                    foreach (NetworkInterface NIC in NetworkInterfaces)
                    {

                        if (NIC.Supports(NetworkInterfaceComponent.IPv4))
                        {

                            IPInterfaceProperties IP_Properties = NIC.GetIPProperties();
                            IPv4InterfaceProperties IPv4_Properties = IP_Properties.GetIPv4Properties();
                            // Interfaces whose IPv4 properties come back null are skipped without
                            // using a slot, so counter can fall behind the interface position.
                            if (IPv4_Properties != null)
                            {

                                NetworkAdapterList[counter].name = NIC.Name;
                                NetworkAdapterList[counter].desc = NIC.Description;

                                NetworkAdapterList[counter].isDHCPEnabled = IPv4_Properties.IsDhcpEnabled;

                                // Only the first IPv4 unicast address and its mask are kept,
                                // because the break at the end of the match stops the scan there.
                                foreach (UnicastIPAddressInformation ip4 in IP_Properties.UnicastAddresses)
                                {

                                    if (ip4.Address.AddressFamily == System.Net.Sockets.AddressFamily.InterNetwork)
                                    {
                                        NetworkAdapterList[counter].IPv4 = ip4.Address.ToString();

                                        NetworkAdapterList[counter].subnetmask = ip4.IPv4Mask.ToString();


                                        // The first IPv4 gateway is taken, whichever unicast
                                        // address was chosen above.
                                        foreach (GatewayIPAddressInformation gateway in IP_Properties.GatewayAddresses)
                                        {
                                            if (gateway.Address.AddressFamily == System.Net.Sockets.AddressFamily.InterNetwork)
                                            {
                                                NetworkAdapterList[counter].gateway = gateway.Address.ToString();
                                                break;
                                            }
                                        }

                                        break;

                                    }

                                }

                                counter++;

                            }
                        }

                    }

                    // Trims the unused tail. For example, with five interfaces of which three have
                    // IPv4 properties, the array shrinks to three entries, which GetItem can read
                    // at indexes 0 to 2.
                    Array.Resize(ref NetworkAdapterList, counter);
                }

                // This is the count of the entries filled, leaving out the interfaces skipped for
                // lacking IPv4.
                return counter;

            }catch(Exception)
            {
                NetworkAdapterList = null;
            }

            // Any exception is reported as 0 and leaves GetItem no entries to read.
            return 0;
        }
    }
}
