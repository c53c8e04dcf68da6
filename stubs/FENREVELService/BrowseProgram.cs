// A stand-in for the engine service: the program's OPC browse commands (11, 12, 279, 280, and 11 and
// 12 as legacy calls) beside the library's in Browse.cs. The stand-in's one OPC UA server serves the
// fixed namespace in EngineState.Misc.cs on each network node it sees (this host only, which an
// empty host name means); it opens no device
// connections, so disconnecting a browse window has nothing to close.
using System;
using System.Linq;
using BeldaTo;

namespace FENREVELService
{
    internal static class BrowseProgramHandlers
    {
        private const string UAPort = ":4840";

        /// <summary>OPCUAFindServers: the OPC UA server URLs on the host StringValue.</summary>
        [Command(11)]
        internal static byte[] OPCUAFindServers(Request r)
        {
            string error = FindServers(r.State, r.Read<Ver_User_Pass_String>().StringValue, out string[] servers);
            return r.Reply(new Strings_Result { Success = error == null, ErrorString = error ?? "", theStrings = servers });
        }

        /// <summary>OPCUAFindServers (legacy object-array call, which the servers dialog sends once it has asked the version that way): args {1, user, pw, host, ...}.</summary>
        [Legacy("OPCUAFindServers")]
        internal static object[] OPCUAFindServersLegacy(LegacyRequest r)
        {
            string error = FindServers(r.State, r.Args.Length > 3 ? r.Args[3] as string : null, out string[] servers);
            return error == null ? new object[] { "Success", servers } : new object[] { "Error", error };
        }

        /// <summary>OPCUAGetEndPoints: the end points of the OPC UA server at the URL StringValue.</summary>
        [Command(12)]
        internal static byte[] OPCUAGetEndPoints(Request r)
        {
            string error = GetEndPoints(r.State, r.Read<Ver_User_Pass_String>().StringValue, out string[] endPoints);
            return r.Reply(new Strings_Result { Success = error == null, ErrorString = error ?? "", theStrings = endPoints });
        }

        /// <summary>OPCUAGetEndPoints (legacy object-array call): args {1, user, pw, url}.</summary>
        [Legacy("OPCUAGetEndPoints")]
        internal static object[] OPCUAGetEndPointsLegacy(LegacyRequest r)
        {
            string error = GetEndPoints(r.State, r.Args.Length > 3 ? r.Args[3] as string : null, out string[] endPoints);
            return error == null ? new object[] { "Success", endPoints } : new object[] { "Error", error };
        }

        /// <summary>The server URL on a host, or an error for an unknown host; an empty host is the engine's own machine.</summary>
        private static string FindServers(EngineState state, string host, out string[] servers)
        {
            servers = null;
            if (string.IsNullOrEmpty(host))
                host = state.NetworkNodes[0];
            if (!state.NetworkNodes.Contains(host, StringComparer.OrdinalIgnoreCase))
                return "Host " + host + " not found";
            servers = new[] { "opc.tcp://" + host + UAPort };
            return null;
        }

        /// <summary>The end points of the server at a URL, or an error where no node serves it.</summary>
        private static string GetEndPoints(EngineState state, string url, out string[] endPoints)
        {
            endPoints = null;
            url = url ?? "";
            if (!state.NetworkNodes.Any(n => string.Equals(url.TrimEnd('/'), "opc.tcp://" + n + UAPort, StringComparison.OrdinalIgnoreCase)))
                return "No OPC UA server at " + url;
            endPoints = state.OPCUAEndPoints;
            return null;
        }

        /// <summary>SecureGetListOfNetworkNodes: {"Success", nodes...}.</summary>
        [Command(279, PackedReply = true)]
        internal static byte[] GetListOfNetworkNodes(Request r) => r.Ok(r.State.NetworkNodes);

        /// <summary>DisconnectFromServers: the OPC servers a browse window (TheString, its AppGUID) opened; the stand-in opens none.</summary>
        [Command(280)]
        internal static byte[] DisconnectFromServers(Request r)
        {
            string appGuid = r.Read<Version_String>().TheString;
            return string.IsNullOrEmpty(appGuid) ? r.Error("No AppGUID given") : r.Ok();
        }
    }
}
