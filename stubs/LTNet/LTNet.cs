// Stand-in for the maker's LTNet network discovery library, which the probe's second generation
// loads by reflection (QUALAVEX/LTNetLoader.vb): the types and members the loader looks up by name.
// It discovers nothing: each call the probe makes is reported back as an InformationalEvent whose
// EventName is the call and whose DebugValue its arguments.
using System;

namespace LTNet
{
    public delegate void NetworkEventHandler(NetworkEventArgs e);
    public delegate void DeviceEventHandler(object subnet, DeviceEventArgs e);
    public delegate void IPEventHandler(object subnet, IPEventArgs e);

    public class NetworkEventArgs : EventArgs
    {
        public string DebugValue { get; set; }
        public string EventName { get; set; }
        public object OldValue { get; set; }
        public object NewValue { get; set; }
        public DateTime EventTime { get; set; }
    }

    public class DeviceEventArgs : EventArgs { }
    public class IPEventArgs : EventArgs { }
    public class Device { }
    public class Host { }
    public class SnmpHost { }
    public class Switch { public SNMPAuth SNMPAuth { get; set; } }
    public class Mac { }
    public class IP { }
    public class SNMPAuth
    {
        public int SNMPVersion;
        public string Password;
        public string Username;
        public int AuthMethod;
        public int EncryptionMethod;
        public string EncryptionPassword;
    }
    public class SwitchMap { }
    public class SwitchPort { }

    public class Network
    {
        public event NetworkEventHandler InformationalEvent;
        public event NetworkEventHandler DebugEvent;
        public event NetworkEventHandler ErrorEvent;
        public event NetworkEventHandler ScanStarted;
        public event NetworkEventHandler ScanFinished;
        public event NetworkEventHandler UpdateStarted;
        public event NetworkEventHandler UpdateFinished;
        public event NetworkEventHandler ConnectivityEvent;
        public event NetworkEventHandler ScanProgressChanged;
        public event NetworkEventHandler ScanProgress;
        public event DeviceEventHandler NewDeviceDetected;
        public event IPEventHandler NewIPDetected;

        public void LoadSubnets(string subnets) { Report("LoadSubnets", subnets); }
        public void AddExclusionIp(string ip) { Report("AddExclusionIp", ip); }
        public void ClearSNMPAuthorizations() { Report("ClearSNMPAuthorizations", ""); }

        public void AddSNMPAuthentication(int version, string password, string username, int authMethod, int encryptMethod, string encryptionPassword)
        {
            Report("AddSNMPAuthentication", "version " + version + ", community or user " + (username == "" ? password : username));
        }

        public void ScanNetwork() { Report("ScanNetwork", "nothing scanned"); }

        private void Report(string call, string arguments)
        {
            NetworkEventHandler handler = InformationalEvent;
            if (handler != null) handler(new NetworkEventArgs { EventName = call, DebugValue = arguments, EventTime = DateTime.Now });
        }
    }
}
