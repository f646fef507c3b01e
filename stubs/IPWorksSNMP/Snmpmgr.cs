// A small working replacement of the nsoftware IPWorks SNMP manager, with the members the agent's
// SnmpService calls: SNMP v1/v2c get, get-next walk and set over UDP. SNMPv3 is not supported.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;

namespace nsoftware.IPWorksSSNMP
{
    public enum SnmpmgrSNMPVersions
    {
        snvSNMPv1 = 1,
        snvSNMPv2c = 2,
        snvSNMPv3 = 3
    }

    /// <summary>The types of SNMP values; each value is its BER tag.</summary>
    public enum SNMPObjectTypes
    {
        sntInteger = 0x02,
        sntString = 0x04,
        sntNull = 0x05,
        sntOID = 0x06,
        sntIPAddress = 0x40,
        sntCounter32 = 0x41,
        sntGauge32 = 0x42,
        sntTimeTicks = 0x43,
        sntOpaque = 0x44,
        sntCounter64 = 0x46,
        sntNoSuchObject = 0x80,
        sntNoSuchInstance = 0x81,
        sntEndOfMibView = 0x82
    }

    /// <summary>
    /// One variable: its OID, type and value. Value is the text of the value (numbers in decimal,
    /// TimeTicks in hundredths of a second, OIDs dotted, strings as UTF-8 text, "" for Null and the
    /// exception types); ValueB the value's bytes as they came.
    /// </summary>
    public class SNMPObject
    {
        public SNMPObject(string oid)
        {
            Oid = oid;
        }

        public SNMPObject(string oid, byte[] value, SNMPObjectTypes objectType)
        {
            Oid = oid;
            ValueB = value;
            ObjectType = objectType;
        }

        public string Oid { get; set; }

        public SNMPObjectTypes ObjectType { get; set; } = SNMPObjectTypes.sntNull;

        public byte[] ValueB { get; set; } = new byte[0];

        public string Value
        {
            get { return Ber.ValueText(ObjectType, ValueB); }
            set { ValueB = Encoding.UTF8.GetBytes(value ?? ""); }
        }
    }

    public class SnmpmgrResponseEventArgs : EventArgs
    {
        public int RequestId { get; set; }
    }

    /// <summary>
    /// Sends requests to RemoteHost:RemotePort from LocalPort (0: any port) and waits Timeout
    /// seconds (0: no limit) for the answer; no answer throws a TimeoutException. The agent's
    /// error-status and its name go to ErrorStatus and ErrorDescription, the answered values into
    /// Objects. RemoteHost may carry a port ("127.0.0.1:19061"), which then replaces RemotePort.
    /// </summary>
    public class Snmpmgr : IDisposable
    {
        private static readonly string[] ErrorNames =
        {
            "noError", "tooBig", "noSuchName", "badValue", "readOnly", "genErr", "noAccess", "wrongType",
            "wrongLength", "wrongEncoding", "wrongValue", "noCreation", "inconsistentValue",
            "resourceUnavailable", "commitFailed", "undoFailed", "authorizationError", "notWritable",
            "inconsistentName"
        };

        private readonly Dictionary<string, string> _config = new Dictionary<string, string>();
        private UdpClient _socket;

        public string About { get; set; }
        public int LocalPort { get; set; }
        public int RemotePort { get; set; } = 161;
        public string RemoteHost { get; set; }
        public int Timeout { get; set; } = 60;
        public int RemoteEngineBoots { get; set; }
        public int RemoteEngineTime { get; set; }
        public object InvokeThrough { get; set; }
        public int RequestId { get; set; } = 1;
        public SnmpmgrSNMPVersions SNMPVersion { get; set; } = SnmpmgrSNMPVersions.snvSNMPv2c;
        public string Community { get; set; } = "public";
        public string User { get; set; }
        public int EncryptionAlgorithm { get; set; }
        public int AuthenticationProtocol { get; set; }
        public string EncryptionPassword { get; set; }
        public string AuthenticationPassword { get; set; }
        public bool StoreWalkObjects { get; set; }

        /// <summary>The most objects a walk collects; 0 for no limit.</summary>
        public int WalkLimit { get; set; }

        public List<SNMPObject> Objects { get; } = new List<SNMPObject>();
        public int ErrorStatus { get; private set; }
        public string ErrorDescription { get; private set; } = "";

        /// <summary>"name=value" keeps a setting and gives ""; "name" gives the kept value or "".</summary>
        public string Config(string setting)
        {
            int equals = setting.IndexOf('=');
            if (equals >= 0)
            {
                _config[setting.Substring(0, equals)] = setting.Substring(equals + 1);
                return "";
            }
            string value;
            return _config.TryGetValue(setting, out value) ? value : "";
        }

        /// <summary>True while the manager's UDP socket is open.</summary>
        public bool Active
        {
            get { return _socket != null; }
            set
            {
                if (value && _socket == null) _socket = new UdpClient(new IPEndPoint(IPAddress.Any, LocalPort));
                if (!value && _socket != null)
                {
                    _socket.Close();
                    _socket = null;
                }
            }
        }

        /// <summary>SNMPv3 engine discovery: not supported here.</summary>
        public void Discover()
        {
            throw new NotSupportedException("SNMPv3 is not supported by this SNMP manager");
        }

        /// <summary>Answers are waited for in the request itself, so there is nothing to pump.</summary>
        public void DoEvents()
        {
        }

        public void Dispose()
        {
            Active = false;
        }

        /// <summary>Gets the values of Objects.</summary>
        public void SendGetRequest()
        {
            Answer(Exchange(Ber.GetRequest, Objects, false));
        }

        /// <summary>Sets Objects to their values and types.</summary>
        public void SendSetRequest()
        {
            Answer(Exchange(Ber.SetRequest, Objects, true));
        }

        /// <summary>
        /// Get-next requests from oid on, while the answers stay below oid, until the agent's MIB
        /// ends or WalkLimit objects were found; with StoreWalkObjects they replace Objects.
        /// </summary>
        public void Walk(string oid)
        {
            if (StoreWalkObjects) Objects.Clear();
            string root = oid.Trim('.');
            string current = root;
            int found = 0;
            while (true)
            {
                SnmpResponse response = Exchange(Ber.GetNextRequest, new[] { new SNMPObject(current) }, false);
                // v1 agents end their MIB with noSuchName; that ends the walk and is no error.
                SetError(response.ErrorStatus == 2 && SNMPVersion == SnmpmgrSNMPVersions.snvSNMPv1 ? 0 : response.ErrorStatus);
                if (response.ErrorStatus != 0 || response.Bindings.Count == 0) break;
                var binding = response.Bindings[0];
                if (binding.Item2 == SNMPObjectTypes.sntEndOfMibView || !binding.Item1.StartsWith(root + ".")) break;
                if (StoreWalkObjects) Objects.Add(new SNMPObject(binding.Item1, binding.Item3, binding.Item2));
                current = binding.Item1;
                if (WalkLimit > 0 && ++found >= WalkLimit) break;
            }
        }

        private void Answer(SnmpResponse response)
        {
            SetError(response.ErrorStatus);
            for (int i = 0; i < response.Bindings.Count && i < Objects.Count; i++)
            {
                Objects[i].Oid = response.Bindings[i].Item1;
                Objects[i].ObjectType = response.Bindings[i].Item2;
                Objects[i].ValueB = response.Bindings[i].Item3;
            }
        }

        private void SetError(int status)
        {
            ErrorStatus = status;
            ErrorDescription = status >= 0 && status < ErrorNames.Length ? ErrorNames[status] : "error " + status;
        }

        /// <summary>Sends one request under the next request id and gives the answer to it.</summary>
        private SnmpResponse Exchange(byte pduType, IList<SNMPObject> objects, bool withValues)
        {
            if (SNMPVersion == SnmpmgrSNMPVersions.snvSNMPv3) throw new NotSupportedException("SNMPv3 is not supported by this SNMP manager");
            Active = true;
            IPEndPoint remote = Remote();
            int id = RequestId++;
            byte[] request = Ber.EncodeMessage(SNMPVersion == SnmpmgrSNMPVersions.snvSNMPv1 ? 0 : 1, Community, pduType, id, objects, withValues);
            _socket.Send(request, request.Length, remote);
            DateTime deadline = DateTime.UtcNow.AddSeconds(Timeout);
            while (true)
            {
                int left = (int)Math.Ceiling((deadline - DateTime.UtcNow).TotalMilliseconds);
                if (Timeout > 0 && left <= 0) throw new TimeoutException("Timeout: no response from " + RemoteHost);
                _socket.Client.ReceiveTimeout = Timeout > 0 ? left : 0;
                IPEndPoint from = null;
                byte[] answer;
                try
                {
                    answer = _socket.Receive(ref from);
                }
                catch (SocketException ex) when (ex.SocketErrorCode == SocketError.TimedOut || ex.SocketErrorCode == SocketError.WouldBlock)
                {
                    throw new TimeoutException("Timeout: no response from " + RemoteHost);
                }
                if (!from.Equals(remote)) continue;
                SnmpResponse response;
                try
                {
                    response = Ber.DecodeResponse(answer);
                }
                catch (Exception)
                {
                    continue;
                }
                if (response.RequestId == id) return response;
            }
        }

        private IPEndPoint Remote()
        {
            string host = RemoteHost ?? "";
            int port = RemotePort;
            int colon = host.LastIndexOf(':');
            if (colon > 0 && host.IndexOf(':') == colon && int.TryParse(host.Substring(colon + 1), out port)) host = host.Substring(0, colon);
            else port = RemotePort;
            IPAddress address;
            if (!IPAddress.TryParse(host, out address))
            {
                address = Dns.GetHostAddresses(host).First(a => a.AddressFamily == AddressFamily.InterNetwork);
            }
            return new IPEndPoint(address, port);
        }
    }
}
