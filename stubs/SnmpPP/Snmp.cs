// Stand-in for the SNMP++ library: targets and the SNMP session that sends requests over UDP.
using System;
using System.Net;
using System.Net.Sockets;
using System.Threading;

namespace Org.Snmp.Snmp_pp
{
    public enum SnmpVersion
    {
        VER1 = 0,
        VER2 = 1
    }

    public class SnmpException : Exception
    {
        public SnmpException(string message) : base(message) { }
    }

    /// <summary>An agent address: "host", "host/port" or "host:port" (port 161 when none is given).</summary>
    public class UdpAddress
    {
        public UdpAddress(string address)
        {
            string host = (address ?? "").Trim();
            Port = 161;
            int cut = host.LastIndexOf('/');
            if (cut < 0 && host.Split(':').Length == 2) cut = host.IndexOf(':');
            if (cut >= 0)
            {
                Port = int.Parse(host.Substring(cut + 1));
                host = host.Substring(0, cut);
            }
            IPAddress ip;
            Address = IPAddress.TryParse(host, out ip) ? ip : Dns.GetHostAddresses(host)[0];
        }

        public IPAddress Address { get; }
        public int Port { get; }
        public override string ToString() => Address + "/" + Port;
    }

    public abstract class SnmpTarget
    {
        /// <summary>Timeout of one attempt in milliseconds, taken by each new target.</summary>
        public static int DefaultTimeout = 5000;
        /// <summary>Number of resends after the first attempt, taken by each new target.</summary>
        public static int DefaultRetries = 1;

        protected SnmpTarget(UdpAddress address, SnmpVersion version)
        {
            Address = address;
            Version = version;
            Timeout = DefaultTimeout;
            Retries = DefaultRetries;
        }

        public UdpAddress Address { get; }
        public SnmpVersion Version { get; }
        public int Timeout { get; set; }
        public int Retries { get; set; }
    }

    /// <summary>A community-based (v1/v2c) target.</summary>
    public class CTarget : SnmpTarget
    {
        public CTarget(UdpAddress address, SnmpVersion version, string readCommunity, string writeCommunity) : base(address, version)
        {
            ReadCommunity = readCommunity ?? "";
            WriteCommunity = writeCommunity ?? "";
        }

        public string ReadCommunity { get; }
        public string WriteCommunity { get; }
    }

    /// <summary>An SNMP session: sends one request and waits for the matching response.</summary>
    public class Snmp : IDisposable
    {
        private static int _requestId = new Random().Next(1, 0x3FFFFFFF);
        private UdpClient _client;

        /// <param name="ipv6">Open the session's socket for IPv6 agents.</param>
        public Snmp(bool ipv6)
        {
            _client = new UdpClient(ipv6 ? AddressFamily.InterNetworkV6 : AddressFamily.InterNetwork);
        }

        /// <summary>
        /// Sends the PDU (SET with the write community, others with the read community), resending
        /// after each timeout, and returns the agent's response PDU; its ErrorStatus holds the
        /// agent's error. Throws SnmpException when no response arrives.
        /// </summary>
        public Pdu Invoke(Pdu pdu, CTarget target)
        {
            if (_client == null) throw new ObjectDisposedException("Snmp");
            pdu.RequestId = Interlocked.Increment(ref _requestId);
            string community = pdu.Type == PduType.Set ? target.WriteCommunity : target.ReadCommunity;
            byte[] request = pdu.Encode(target.Version, community);
            var agent = new IPEndPoint(target.Address.Address, target.Address.Port);
            for (int attempt = 0; attempt <= Math.Max(0, target.Retries); attempt++)
            {
                _client.Send(request, request.Length, agent);
                DateTime until = DateTime.UtcNow.AddMilliseconds(Math.Max(1, target.Timeout));
                while (true)
                {
                    int left = (int)(until - DateTime.UtcNow).TotalMilliseconds;
                    if (left <= 0) break;
                    _client.Client.ReceiveTimeout = left;
                    byte[] data;
                    try
                    {
                        IPEndPoint from = null;
                        data = _client.Receive(ref from);
                    }
                    catch (SocketException ex) when (ex.SocketErrorCode == SocketError.TimedOut || ex.SocketErrorCode == SocketError.ConnectionReset || ex.SocketErrorCode == SocketError.ConnectionRefused || ex.SocketErrorCode == SocketError.WouldBlock)
                    {
                        // ConnectionReset/Refused is the ICMP "port unreachable" of a closed port: wait out the timeout as for a lost reply.
                        if (ex.SocketErrorCode != SocketError.TimedOut) Thread.Sleep(Math.Min(left, 50));
                        continue;
                    }
                    Pdu response;
                    try { response = Pdu.Decode(data); }
                    catch (SnmpException) { continue; }
                    if (response != null && response.RequestId == pdu.RequestId) return response;
                }
            }
            throw new SnmpException("SNMP request to " + target.Address + " timed out");
        }

        public void Dispose()
        {
            _client?.Close();
            _client = null;
        }
    }
}
