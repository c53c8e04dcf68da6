// A stand-in for the engine service: browsing OPC DA, OPC UA and AB controllers on the service host
// (commands 13, 14, 101, 282-285, 288 and the legacy SecureGetBrowseOPCItemsAll). OPC servers and PLCs
// are devices: the stand-in reaches none and answers from the small fixed namespace in
// EngineState.Misc.cs. ImportABTags reads a controller's CSV tag export file and adds its tags to the
// tag tree.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using BeldaTo;

namespace FENREVELService
{
    internal static class BrowseHandlers
    {
        private const string UANamespace = "2";

        /// <summary>GetListOfOPCServers.</summary>
        [Command((int)Protobuf_FENREVELComms_Enum.CommandTypes.SecureGetListOfOPCServers3, PackedReply = true)]
        internal static byte[] GetListOfOPCServers(Request r) => r.Ok(r.State.OPCServers);

        /// <summary>GetListOfAEOPCServers.</summary>
        [Command(283, PackedReply = true)]
        internal static byte[] GetListOfAEOPCServers(Request r) => r.Ok(r.State.AEOPCServers);

        /// <summary>GetOPCBranches(WithDisplayNames): (branch name, branch path) pairs under ReferencePath.</summary>
        [Command(284, PackedReply = true)]
        internal static byte[] GetOPCBranches(Request r)
        {
            var req = r.Read<Get_OPCBranches_4>();
            string error = CheckBranch(r.State, req.ServerName, req.ReferencePath, out string prefix);
            if (error != null)
                return r.Error(error);
            var pairs = new List<string>();
            foreach (string branch in r.State.OPCItems.Keys
                         .Where(id => id.StartsWith(prefix, StringComparison.Ordinal) && id.IndexOf('.', prefix.Length) > 0)
                         .Select(id => id.Substring(0, id.IndexOf('.', prefix.Length)))
                         .Distinct())
            {
                pairs.Add(branch.Substring(prefix.Length));
                pairs.Add(branch);
            }
            return r.Ok(pairs.ToArray());
        }

        /// <summary>GetOPCItems: (item name, item id) pairs directly under ReferencePath; an item id is qualified by the server name ("Server.Branch.Item").</summary>
        [Command(285, PackedReply = true)]
        internal static byte[] GetOPCItems(Request r)
        {
            var req = r.Read<Get_OPCBranches_4>();
            string error = CheckBranch(r.State, req.ServerName, req.ReferencePath, out string prefix);
            if (error != null)
                return r.Error(error);
            var pairs = new List<string>();
            foreach (string id in r.State.OPCItems.Keys.Where(id => id.StartsWith(prefix, StringComparison.Ordinal) && id.IndexOf('.', prefix.Length) < 0))
            {
                pairs.Add(id.Substring(prefix.Length));
                pairs.Add(ItemId(req.ServerName, id));
            }
            return r.Ok(pairs.ToArray());
        }

        /// <summary>GetOPCItemsAll (legacy object-array call): args {1, user, pw, node, guid, server, path}; every item id under the path, qualified as GetOPCItems gives them.</summary>
        [Legacy("SecureGetBrowseOPCItemsAll")]
        internal static object[] GetOPCItemsAll(LegacyRequest r)
        {
            string error = CheckBranch(r.State, r.Args[5] as string, r.Args[6] as string, out string prefix);
            if (error != null)
                return new string[] { "Error", error };
            return new[] { "Success" }.Concat(r.State.OPCItems.Keys.Where(id => id.StartsWith(prefix, StringComparison.Ordinal)).Select(id => ItemId((string)r.Args[5], id))).ToArray();
        }

        /// <summary>GetOPCItemProperties: the asked-for properties of one item (FullItemPath without its server name); the data type as its index in the program's OPC data type lists.</summary>
        [Command((int)FENREVELProtobufCommands.FENREVELCommands.GetOPCItemProperties, PackedReply = true)]
        internal static byte[] GetOPCItemProperties(Request r)
        {
            var req = r.Read<Get_Property_Items>();
            var result = new KeyGUID_OPC_Properties { KeyGUID = req.SendAppGUID };
            if (!r.State.OPCServers.Contains(req.ServerName))
                result.ErrorString = "OPC server " + req.ServerName + " not found";
            else if (req.FullItemPath == null || !r.State.OPCItems.TryGetValue(req.FullItemPath, out OPCItem item))
                result.ErrorString = "OPC item " + req.FullItemPath + " not found";
            else
            {
                bool[] want = req.PropertiesToReturn ?? new bool[6];
                bool Want(int i) => i < want.Length && want[i];
                result.Status = true;
                result.Properties = new[]
                {
                    new OPC_Properties
                    {
                        Status = true,
                        IncludeDataType = Want(0), DataTypeAsInt = item.VarType == 11 ? 10 : item.VarType == 3 ? 6 : 0,
                        IncludeScanRate = Want(1), ScanRate = 1000,
                        IncludeDescription = Want(2), Description = item.Description,
                        IncludeUnits = Want(3), Units = item.Units,
                        IncludeEUType = Want(4), EUTypeAsInt = 0,
                        IncludeEUInfo = Want(5),
                    },
                };
            }
            return r.Reply(result);
        }

        /// <summary>OPCUABrowse: folders and variables under StartingNodeID ("" = the root), or every variable below it.</summary>
        [Command((int)FENREVELProtobufCommands.FENREVELCommands.OPCUABrowse)]
        internal static byte[] OPCUABrowse(Request r)
        {
            var req = r.Read<OPC_UA_Browse>();
            if (req.ServerURL == null || !req.ServerURL.StartsWith("opc.tcp://", StringComparison.OrdinalIgnoreCase))
                return r.Reply(new OPC_UA_Browse_Result { Success = false, ErrorString = "Invalid OPC UA server URL " + req.ServerURL });
            string prefix = "";
            string start = req.StartingNodeID ?? "";
            if (start != "")
            {
                string nodeId = start.StartsWith("ns=" + UANamespace + ";s=", StringComparison.Ordinal) ? start.Substring(UANamespace.Length + 6) : null;
                if (nodeId == null || !r.State.OPCItems.Keys.Any(id => id.StartsWith(nodeId + ".", StringComparison.Ordinal)))
                    return r.Reply(new OPC_UA_Browse_Result { Success = false, ErrorString = "Node " + start + " is not a folder of the server" });
                prefix = nodeId + ".";
            }
            var below = r.State.OPCItems.Keys.Where(id => id.StartsWith(prefix, StringComparison.Ordinal)).ToList();
            var folders = req.GetOnlyVariables || req.GetAllItems
                ? new List<string>()
                : below.Where(id => id.IndexOf('.', prefix.Length) > 0).Select(id => id.Substring(0, id.IndexOf('.', prefix.Length))).Distinct().ToList();
            var variables = req.GetAllItems ? below : below.Where(id => id.IndexOf('.', prefix.Length) < 0).ToList();
            return r.Reply(new OPC_UA_Browse_Result
            {
                Success = true,
                Version = req.Version,
                FolderNames = folders.Select(f => f.Substring(f.LastIndexOf('.') + 1)).ToArray(),
                FolderNodeIDs = folders.Select(UANodeId).ToArray(),
                VariableNames = variables.Select(v => v.Substring(v.LastIndexOf('.') + 1)).ToArray(),
                VariableNodeIDs = variables.Select(UANodeId).ToArray(),
                VariableNamespaces = variables.Select(v => UANamespace).ToArray(),
                VariableDescriptions = variables.Select(v => r.State.OPCItems[v].Description).ToArray(),
                VariableDataTypes = variables.Select(v => UADataType(r.State.OPCItems[v].VarType)).ToArray(),
                VariableIdTypes = variables.Select(v => "String").ToArray(),
            });
        }

        /// <summary>GetABPrograms (GetABTags false) and GetABTags (true, one program) of the stand-in's controller.</summary>
        [Command(14)]
        internal static byte[] ABBrowse(Request r)
        {
            var req = r.Read<AB_Browse>();
            if (!req.GetABTags)
                return r.Reply(new AB_Browse_Result
                {
                    Success = true,
                    ABTags = r.State.ABPrograms.Keys.Select(p => new AB_Browse_Tag { ProgramAndTag = p, LogixType = "", Tag = p }).ToArray(),
                });
            if (req.ProgramName == null || !r.State.ABPrograms.TryGetValue(req.ProgramName, out string[][] tags))
                return r.Reply(new AB_Browse_Result { Success = false, ErrorString = "Program " + req.ProgramName + " not found in the controller" });
            return r.Reply(new AB_Browse_Result
            {
                Success = true,
                ABTags = tags.Select(t => new AB_Browse_Tag { ProgramAndTag = "Program:" + req.ProgramName + "." + t[0], LogixType = t[1], Tag = t[0] }).ToArray(),
            });
        }

        /// <summary>
        /// ImportABTags: reads the CSV tag export at FilePath on the service host
        /// and adds one tag per TAG row to TagGroup, program-scoped tags in a subgroup per program. The
        /// columns are type, scope (empty for the controller, else the program), name, description, data
        /// type, ...; other rows (remarks, the header, comments, aliases) are skipped. Data types map as
        /// the program's AB browser maps them; tags of other types are skipped.
        /// </summary>
        [Command(101)]
        internal static byte[] ImportABTags(Request r)
        {
            var req = r.Read<Import_AB_Tags>();
            if (req.RSLogixType != (int)Config.LogixType.Logix5000)
                return r.Error("The stand-in does not import .EAS files");
            if (!File.Exists(req.FilePath))
                return r.Error("File " + req.FilePath + " not found");
            int count = 0;
            foreach (string[] row in File.ReadAllLines(req.FilePath).Select(Csv.Split))
            {
                if (row.Length < 5 || row[0].Trim() != "TAG")
                    continue;
                string program = row[1].Trim();
                string name = row[2].Trim();
                string logixType = row[4].Trim();
                string dataType = DataType(logixType);
                if (name == "" || dataType == null)
                    continue;
                string full = TagTree.Full(program == "" ? req.TagGroup : TagTree.Full(req.TagGroup, program), name);
                TagTree.AddTag(r.State, full);
                TagTree.Set(r.State, full, "Value", "DataType", dataType);
                TagTree.Set(r.State, full, "Value", "DataSource", "ABLogix");
                TagTree.Set(r.State, full, "Value", "DriverInterface", req.DriverInterface ?? "");
                TagTree.Set(r.State, full, "Value", "PollingRate", req.PollRate);
                TagTree.Set(r.State, full, "Value", "ABAddress", program == "" ? name : "Program:" + program + "." + name);
                TagTree.Set(r.State, full, "Value", "ABLogixDataType", logixType.ToUpperInvariant().Contains("STRING") ? "STR" : "AUTO");
                count++;
            }
            if (count == 0)
                return r.Error("No tags found in " + req.FilePath);
            return r.Ok(count + " tags imported");
        }

        /// <summary>The tag data type of a controller data type, null for types that are not imported.</summary>
        private static string DataType(string logixType)
        {
            if (logixType.ToUpperInvariant().Contains("STRING"))
                return "String";
            switch (logixType)
            {
                case "BOOL": return "Boolean";
                case "SINT": return "Short";
                case "INT":
                case "DINT":
                case "DWORD": return "Integer";
                case "REAL": return "Single";
                case "LINT": return "Long";
                case "USINT": return "UShort";
                case "UINT":
                case "UDINT": return "UInteger";
                case "ULINT": return "ULong";
                case "LREAL": return "Double";
                default: return null;
            }
        }

        /// <summary>The prefix of item ids below ReferencePath, or an error for an unknown server or branch.</summary>
        private static string CheckBranch(EngineState state, string server, string path, out string prefix)
        {
            prefix = string.IsNullOrEmpty(path) ? "" : path + ".";
            if (!state.OPCServers.Contains(server))
                return "OPC server " + server + " not found";
            string p = prefix;
            if (p != "" && !state.OPCItems.Keys.Any(id => id.StartsWith(p, StringComparison.Ordinal)))
                return "Branch " + path + " not found";
            return null;
        }

        /// <summary>The id of an item of the namespace as the OPC DA server lists it and a tag's OPC item holds it: the server name first.</summary>
        internal static string ItemId(string server, string id) => server + "." + id;

        private static string UANodeId(string id) => "ns=" + UANamespace + ";s=" + id;

        /// <summary>A variable's data type by the program's tag data type names, which its OPC UA browser reads.</summary>
        private static string UADataType(int varType) => varType == 11 ? "Boolean" : varType == 3 ? "Integer" : "Double Float";
    }
}
