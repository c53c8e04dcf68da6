// A stand-in for the engine service: the program's OPC browse commands (11, 12, 279, 280) beside the
// library's in Browse.cs. The stand-in's one OPC UA server serves the fixed namespace in
// EngineState.Misc.cs on each network node it sees (this host only, which an empty host name means);
// it opens no device connections, so disconnecting a browse window has nothing to close.
using System;
using System.Linq;
using BeldaTo;

namespace FENREVELService
{
    internal static class BrowseProgramHandlers
    {
        private const string UAPort = ":4840";

        /// <summary>OPCUAFindServers: the OPC UA server URL on the host StringValue (an empty host is the engine's own machine), or an error for an unknown host.</summary>
        [Command(11)]
        internal static byte[] OPCUAFindServers(Request r)
        {
            string host = r.Read<Ver_User_Pass_String>().StringValue;
            if (string.IsNullOrEmpty(host))
                host = r.State.NetworkNodes[0];
            if (!r.State.NetworkNodes.Contains(host, StringComparer.OrdinalIgnoreCase))
                return r.Reply(new Strings_Result { Success = false, ErrorString = "Host " + host + " not found" });
            return r.Reply(new Strings_Result { Success = true, ErrorString = "", theStrings = new[] { "opc.tcp://" + host + UAPort } });
        }

        /// <summary>OPCUAGetEndPoints: the end points of the OPC UA server at the URL StringValue, or an error where no node serves it.</summary>
        [Command(12)]
        internal static byte[] OPCUAGetEndPoints(Request r)
        {
            string url = r.Read<Ver_User_Pass_String>().StringValue ?? "";
            if (!r.State.NetworkNodes.Any(n => string.Equals(url.TrimEnd('/'), "opc.tcp://" + n + UAPort, StringComparison.OrdinalIgnoreCase)))
                return r.Reply(new Strings_Result { Success = false, ErrorString = "No OPC UA server at " + url });
            return r.Reply(new Strings_Result { Success = true, ErrorString = "", theStrings = r.State.OPCUAEndPoints });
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
