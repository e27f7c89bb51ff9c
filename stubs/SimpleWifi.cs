// Stands in for SimpleWifi, the Windows WLAN wrapper the app uses to list and join WiFi networks
// (Wifi, AccessPoint, AuthRequest, WifiStatus; only the members the app calls).
// It stands for the PC's WiFi adapter: it reports the adapters the system lists and the networks
// it has found, which are none, since it cannot scan; it joins no network.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.NetworkInformation;

namespace SimpleWifi
{
    public enum WifiStatus
    {
        Disconnected,
        Connected
    }

    public class Wifi
    {
        private readonly List<NetworkInterface> adapters;

        public Wifi()
        {
            adapters = NetworkInterface.GetAllNetworkInterfaces()
                .Where(n => n.NetworkInterfaceType == NetworkInterfaceType.Wireless80211)
                .ToList();
        }

        /// <summary>The networks the adapter has found: none. Throws when the PC has no WiFi adapter.</summary>
        public List<AccessPoint> GetAccessPoints()
        {
            if (adapters.Count == 0)
                throw new InvalidOperationException("This computer has no WiFi adapter.");
            return new List<AccessPoint>();
        }

        /// <summary>The link this class joined: it joins none, so always Disconnected.</summary>
        public WifiStatus ConnectionStatus
        {
            get { return WifiStatus.Disconnected; }
        }

        /// <summary>Leaves the network this class joined; it joins none, so there is nothing to leave.</summary>
        public void Disconnect()
        {
        }
    }

    public class AccessPoint
    {
        internal AccessPoint(string name, uint signalStrength)
        {
            Name = name;
            SignalStrength = signalStrength;
        }

        public string Name { get; private set; }

        public uint SignalStrength { get; private set; }

        public bool IsConnected
        {
            get { return false; }
        }

        /// <summary>Joining a network is not possible here: returns false.</summary>
        public bool Connect(AuthRequest request, bool overwriteProfile = false)
        {
            return false;
        }
    }

    public class AuthRequest
    {
        public AuthRequest(AccessPoint accessPoint)
        {
            AccessPoint = accessPoint;
        }

        public AccessPoint AccessPoint { get; private set; }

        public string Password { get; set; }
    }
}
