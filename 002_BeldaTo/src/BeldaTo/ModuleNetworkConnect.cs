using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Sockets;
using System.Security.Cryptography;

namespace BeldaTo
{
    /// <summary>
    /// Process-wide network helpers: the instance GUID that requests carry, and the reachability
    /// probe that GetOPCWCF runs before it connects to a node.
    /// </summary>
    internal static class ModuleNetworkConnect
    {
        private static string m_InstanceGUID = "";
        private static readonly object m_Lock = new object();
        // Probe results by the caller's guid: 1 reachable, -1 not reachable.
        private static readonly Dictionary<string, int> m_SocketResults = new Dictionary<string, int>();

        /// <summary>
        /// The GUID of this process, created from 16 random bytes on first use.
        /// </summary>
        internal static string InstanceGUID()
        {
            lock (m_Lock)
            {
                if (string.IsNullOrEmpty(m_InstanceGUID))
                {
                    byte[] Bytes = new byte[16];
                    using (RandomNumberGenerator rng = RandomNumberGenerator.Create())
                    {
                        rng.GetBytes(Bytes);
                    }
                    m_InstanceGUID = new Guid(Bytes).ToString();
                }
                return m_InstanceGUID;
            }
        }

        /// <summary>
        /// Probes the node and port now and keeps the result under guid for CheckForSocketResult.
        /// </summary>
        internal static void AddSocketNodeToCheck(string NetworkNode, int PortNumber, string guid, bool PreferredNetwork)
        {
            int result = ProcessSocketCheck(NetworkNode, PortNumber) ? 1 : -1;
            lock (m_Lock)
            {
                m_SocketResults[guid] = result;
            }
        }

        /// <summary>
        /// Returns and forgets the probe result for guid: 1 reachable, -1 not reachable. A guid
        /// with no probe gives -1, so a caller polling for a non-zero result always ends.
        /// </summary>
        internal static int CheckForSocketResult(string guid)
        {
            lock (m_Lock)
            {
                int result;
                if (m_SocketResults.TryGetValue(guid, out result))
                {
                    m_SocketResults.Remove(guid);
                    return result;
                }
                return -1;
            }
        }

        /// <summary>
        /// True only if a TCP connection to the node's first IPv4 address opens within 2000 ms; the
        /// socket is closed right away. An unresolvable name or a node with only IPv6 addresses
        /// gives false.
        /// </summary>
        private static bool ProcessSocketCheck(string NetworkNodeToCheck, int PortNumberToCheck)
        {
            bool networkAvailable = false;
            IPAddress IP4 = null;

            try
            {
                foreach (IPAddress CheckIP in Dns.GetHostAddresses(NetworkNodeToCheck))
                {
                    if (CheckIP.AddressFamily == AddressFamily.InterNetwork)
                    {
                        IP4 = CheckIP;
                        break;
                    }
                }
            }
            catch (Exception)
            {
            }

            if (IP4 != null)
            {
                Socket socket1 = null;
                try
                {
                    socket1 = new Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp);
                    socket1.BeginConnect(IP4, PortNumberToCheck, null, null).AsyncWaitHandle.WaitOne(2000, true);
                    networkAvailable = socket1.Connected;
                    socket1.Close();
                }
                catch (SocketException)
                {
                    try
                    {
                        if (socket1 != null)
                        {
                            socket1.Close();
                        }
                    }
                    catch
                    {
                    }
                }
            }
            return networkAvailable;
        }
    }
}
