// A stand-in for the engine service: the program's data route commands (add, remove, CSV with a tag
// file per route; save and load are the sections' own, SectionsCommands) and Live Data Cloud servers (add, remove, the nodes they host), on the
// DataRoute and RemoteSCADAHosting section stores (the Live Data Cloud page edits remote SCADA hosting). A Live Data Cloud server is kept as the group named
// "Server: <server> Hosting Name: <hosting name>", the text the program lists and removes it by.
using System.Linq;
using BeldaTo;

namespace FENREVELService
{
    internal static class DataRouteCommands
    {
        private const string HostingNameLabel = " Hosting Name: ";

        [Command(391)]
        internal static byte[] AddDataRoute(Request r)
        {
            return SectionsCommands.Done(r, r.State.Sections[SectionStore.DataRoute].Add(r.Read<Ver_User_Pass_String>().StringValue));
        }

        [Command(392)]
        internal static byte[] RemoveDataRoute(Request r)
        {
            return SectionsCommands.Done(r, r.State.Sections[SectionStore.DataRoute].Remove(r.Read<Ver_User_Pass_String>().StringValue));
        }

        /// <summary>Data route CSV import: master lines with a Name column and one tag file per route.</summary>
        [Command(394)]
        internal static byte[] DataRouteCSVImportWithFields(Request r)
        {
            return SectionsProgramCommands.ImportWithFields(r, SectionStore.DataRoute, "DataRouteTags");
        }

        /// <summary>The CSV header: a bare string.</summary>
        [Command(395)]
        internal static byte[] DataRouteCSVHeader(Request r)
        {
            return r.Reply(r.State.Sections[SectionStore.DataRoute].Header());
        }

        [Command(396, PackedReply = true)]
        internal static byte[] DataRouteCSVExportWithFields(Request r)
        {
            return SectionsProgramCommands.ExportWithFields(r, SectionStore.DataRoute, "DataRouteTags", "Destination Tag,Use Source Tag,Source Tag,Source Data Type,Source Value,Delay Time");
        }

        [Command(197)]
        internal static byte[] AddLiveDataCloudServer(Request r)
        {
            var req = r.Read<Remote_SCADA_Host_Server>();
            if (string.IsNullOrEmpty(req.ServerNodeName) || string.IsNullOrEmpty(req.RemoteSCADAHostingName))
                return r.Error("A server and a hosting name are required");
            SectionStore s = r.State.Sections[SectionStore.RemoteSCADAHosting];
            string name = "Server: " + req.ServerNodeName + HostingNameLabel + req.RemoteSCADAHostingName;
            return SectionsCommands.Done(r, s.Add(name) ?? s.Set(name, new[] { "EnableHosting", "Server", "HostingName" }, new object[] { req.EnableHosting, req.ServerNodeName, req.RemoteSCADAHostingName }));
        }

        [Command(198)]
        internal static byte[] RemoveLiveDataCloudServer(Request r)
        {
            return SectionsCommands.Done(r, r.State.Sections[SectionStore.RemoteSCADAHosting].Remove(r.Read<Ver_User_Pass_String>().StringValue));
        }

        /// <summary>Live Data Cloud nodes trying to host here: the hosting name of every server kept.</summary>
        [Command(28)]
        internal static byte[] GetLiveDataCloudNodesTrying(Request r)
        {
            return r.Reply(new Connected_Nodes { Result = "Success", ErrorString = "", Nodes = HostingNames(r.State, false) });
        }

        /// <summary>The hosting names of the Live Data Cloud servers kept, only those with hosting enabled when enabledOnly.</summary>
        internal static string[] HostingNames(EngineState state, bool enabledOnly)
        {
            SectionStore s = state.Sections[SectionStore.RemoteSCADAHosting];
            return s.Names().Where(n => !enabledOnly || (bool)s.Get(n, "EnableHosting", out string unused))
                .Select(n => SectionStore.ToText(s.Get(n, "HostingName", out string unused))).Where(h => h != "").ToArray();
        }
    }
}
