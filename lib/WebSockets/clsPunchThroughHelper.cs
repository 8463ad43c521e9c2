using System;
using System.Net;
using Newtonsoft.Json;

namespace WebSockets.Common.Punchthrough
{
    /// <summary>
    /// State of one TCP punch-through between a client and a host, sent as JSON under key "v" of "tcppunch"
    /// messages through the router: the client fills its endpoints (step 1), the router adds the client's external
    /// endpoint and passes it to the host (step 2), the host adds its endpoints (step 3), the router adds the host's
    /// external endpoint and passes the full state to both (step 4), which then connect to each other directly.
    /// </summary>
    public class clsPunchThroughHelper
    {
        public enum enumPunchStep
        {
            unknown = 0,
            clientInfoSent = 1,
            clientInfoReceived = 2,
            hostInfoReceived = 3,
            bothinfoReceived = 4
        }

        public clsPunchThroughHelper()
        {
        }

        /// <summary>Step 1, on the client: local = the client's end of its router connection, remote = the router's end.</summary>
        public clsPunchThroughHelper(string networkName, EndPoint local, EndPoint remote)
        {
            NetworkName = networkName;
            (ClientInternalIP, ClientInternalPort) = Split(local);
            (RouterIP, RouterPort) = Split(remote);
            CurrentStep = enumPunchStep.clientInfoSent;
        }

        public Guid punchthroughGUID { get; set; } = Guid.NewGuid();
        public enumPunchStep CurrentStep { get; set; }
        public string NetworkName { get; set; }
        public string HostServiceID { get; set; }
        public string RouterIP { get; set; }
        public int RouterPort { get; set; }
        public string HostExternalIP { get; set; }
        public int HostExternalPort { get; set; }
        public string HostInternalIP { get; set; }
        public int HostInternalPort { get; set; }
        public string ClientExternalIP { get; set; }
        public int ClientExternalPort { get; set; }
        public string ClientInternalIP { get; set; }
        public int ClientInternalPort { get; set; }

        /// <summary>Step 3, on the host: its router connection (service id and endpoints) is opened.</summary>
        public void SetStep3(string serviceId, EndPoint local, EndPoint remote)
        {
            HostServiceID = serviceId;
            (HostInternalIP, HostInternalPort) = Split(local);
            CurrentStep = enumPunchStep.hostInfoReceived;
        }

        public static string Serialize<T>(T obj) => JsonConvert.SerializeObject(obj);

        public static T Deserialize<T>(string json) => JsonConvert.DeserializeObject<T>(json);

        private static (string, int) Split(EndPoint endPoint)
        {
            var ip = (IPEndPoint)endPoint;
            return ((ip.Address.IsIPv4MappedToIPv6 ? ip.Address.MapToIPv4() : ip.Address).ToString(), ip.Port);
        }
    }
}
