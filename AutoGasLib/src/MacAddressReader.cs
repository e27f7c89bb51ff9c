/*
 * Collects the MAC addresses of the machine's wired network adapters as MacAddressInfo lists,
 * using two routes. GetMacAddressesPnP queries WMI's Win32_NetworkAdapter and keeps adapters whose
 * PnP device ID contains "PCI\". GetMacAddressesNic walks NetworkInterface.GetAllNetworkInterfaces
 * for Ethernet-type interfaces and drops Bluetooth entries. GetMacAddresses runs both and prefers
 * the WMI result. ShowNetworkInterfaces enumerates the same Ethernet interfaces but returns
 * nothing.
 */
using System;
using System.Collections.Generic;
using System.Management;
using System.Net.NetworkInformation;

namespace AutoGasLib
{
    public class MacAddressReader
    {
        /// <summary>
        /// Both queries always run, even when the PnP list ends up being used. The PnP list wins
        /// whenever it has at least one entry. Otherwise the NIC list is returned, and that is null
        /// when no Ethernet interface is found.
        /// </summary>
        public static List<MacAddressInfo> GetMacAddresses()
        {
            //
            // Read Pnp device table first
            //
            List<MacAddressInfo> list = GetMacAddressesPnP();
            //
            // Read with normal method next
            //
            List<MacAddressInfo> list2 = GetMacAddressesNic();

            if (list.Count > 0)
                return list;

            return list2;
        }

        public static List<MacAddressInfo> GetMacAddressesPnP()
        {
            List<MacAddressInfo> list = new List<MacAddressInfo>();

            // The WHERE clause skips adapters that lack either property, so the indexers below
            // never meet a missing value.
            ManagementObjectSearcher oSearcher = new ManagementObjectSearcher("Select MACAddress,PNPDeviceID FROM Win32_NetworkAdapter WHERE MACAddress IS NOT NULL AND PNPDeviceID IS NOT NULL");
            ManagementObjectCollection adapter = oSearcher.Get();
            foreach (ManagementObject queryObj in adapter)
            {
                String pnpid = queryObj["PNPDeviceID"].ToString();
                if (pnpid.Contains("PCI\\"))
                {
                    //
                    // It's a PCI device. e.g USB ethernet adapters are excluded because of their Product IDs
                    //
                    String macid = queryObj["MACAddress"].ToString();
                    // WMI reports the address as colon-separated hex pairs. The colons are removed
                    // so MacStringToBytes gets only the hex digits, e.g. "00:1A:2B:3C:4D:5E"
                    // becomes "001A2B3C4D5E".
                    macid = macid.Replace(":", string.Empty);

                    MacAddressInfo info = new MacAddressInfo();
                    info.physicalAddress = MacAddressInfo.MacStringToBytes(macid);
                    // Every entry from this route is tagged Ethernet and carries its PnP device ID
                    // as the description.
                    info.type = NetworkInterfaceType.Ethernet;
                    info.description = pnpid;

                    list.Add(info);
                }
            }

            return list;
        }

        public static List<MacAddressInfo> GetMacAddressesNic()
        {
            IPGlobalProperties computerProperties = IPGlobalProperties.GetIPGlobalProperties();
            NetworkInterface[] nics = NetworkInterface.GetAllNetworkInterfaces();
            // Unlike GetMacAddressesPnP, this method returns null rather than an empty list when
            // nothing qualifies, both here and when no interface passes the Ethernet filter below.
            if (nics == null || nics.Length < 1)
            {
                return null;
            }

            List<MacAddressInfo> list = new List<MacAddressInfo>();

            if (nics != null && nics.Length > 0)
            {
                foreach (NetworkInterface adapter in nics)
                {
                    // Only look for ethernet devices.
                    if (adapter.NetworkInterfaceType == NetworkInterfaceType.Ethernet ||
                            adapter.NetworkInterfaceType == NetworkInterfaceType.Ethernet3Megabit ||
                            adapter.NetworkInterfaceType == NetworkInterfaceType.FastEthernetFx ||
                            adapter.NetworkInterfaceType == NetworkInterfaceType.FastEthernetT ||
                            adapter.NetworkInterfaceType == NetworkInterfaceType.GigabitEthernet)
                    {
                        list.Add(new MacAddressInfo(adapter));
                    }
                }
            }

            if (list.Count == 0)
                return null;

            // Bluetooth filtering only runs with two or more entries, so a lone Bluetooth adapter
            // is kept. With several entries, all of them may be removed, which leaves an empty
            // list.
            if (list.Count > 1)
            {
                //
                // delete bluetooth devices from the list
                // (we're looking for real NICs)
                //
                for (int i = 0; i < list.Count; i++)
                {
                    if (list[i].description.ToUpper().IndexOf("BLUETOOTH") != -1)
                    {
                        list.Remove(list[i]);
                        // Remove shifts the later entries down one place, so the index steps back
                        // to examine the entry that moved into slot i.
                        i--;
                    }
                }
            }

            return list;
        }

        public static void ShowNetworkInterfaces()
        {
            IPGlobalProperties computerProperties = IPGlobalProperties.GetIPGlobalProperties();
            NetworkInterface[] nics = NetworkInterface.GetAllNetworkInterfaces();
            if (nics == null || nics.Length < 1)
            {
                return;
            }

            foreach (NetworkInterface adapter in nics)
            {
                // Only look for ethernet devices.
                if (adapter.NetworkInterfaceType == NetworkInterfaceType.Ethernet ||
                        adapter.NetworkInterfaceType == NetworkInterfaceType.Ethernet3Megabit ||
                        adapter.NetworkInterfaceType == NetworkInterfaceType.FastEthernetFx ||
                        adapter.NetworkInterfaceType == NetworkInterfaceType.FastEthernetT ||
                        adapter.NetworkInterfaceType == NetworkInterfaceType.GigabitEthernet)
                {
                    PhysicalAddress address = adapter.GetPhysicalAddress();
                    byte[] bytes = address.GetAddressBytes();
                    IPInterfaceProperties properties = adapter.GetIPProperties();

                    for (int i = 0; i < bytes.Length; i++)
                    {
                        string oString = ((i == bytes.Length - 1) ? "" : ":");
                    }
                }
            }
        }
    }
}
