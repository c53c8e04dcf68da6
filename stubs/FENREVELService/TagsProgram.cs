// A stand-in for the engine service: the commands the program's tags page, tag browser and user
// interface menu send (400, 321, 402, 361, 68, 64, 291, 405), served from the in-memory tag tree,
// the driver interfaces section, the fixed OPC namespace and the options. The stand-in reaches no
// device: a tag whose Value comes from a device reads as bad quality and keeps its last value.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using BeldaTo;

namespace FENREVELService
{
    internal static class TagsProgramHandlers
    {
        /// <summary>Group tags with quality: the tags in ReferenceGroup (and its subgroups when GetAllTagNames).</summary>
        [Command(400)]
        internal static byte[] GetTagNQs(Request r)
        {
            var req = r.Read<Get_TagNQs>();
            if (!TagsStructureHandlers.GroupExists(r.State, req.ReferenceGroup))
                return r.Reply(new Get_TagNQsResult { Success = false, ErrorString = "Group " + req.ReferenceGroup + " does not exist" });
            return r.Reply(new Get_TagNQsResult
            {
                Success = true,
                ErrorString = "",
                TagNQs = r.State.Tags.Where(kv => TagTree.InGroup(kv.Key, req.ReferenceGroup, req.GetAllTagNames))
                    .Select(kv => new TagNQ { FullName = kv.Key, ShortName = kv.Key.Substring(kv.Key.LastIndexOf('.') + 1), Quality = Quality(r.State, kv.Value) })
                    .ToArray(),
            });
        }

        /// <summary>Service status and the value of one tag (TagName, or TagName.Parameter, under ReferenceGroup), with the time the value last changed.</summary>
        [Command(321)]
        internal static byte[] GetServiceStatusAndTagValue(Request r)
        {
            var req = r.Read<Get_Service_Status_And_Tag_Value>();
            bool errors = InfoHandlers.CurrentErrors(r.State).Any();
            var reply = new Service_Status_And_Tag_Value_Timestamp
            {
                Runtime = r.State.InRuntime,
                LicenseString = InfoHandlers.LicenseString,
                SystemErrorHasOccurredAndNotRead = errors,
                SystemErrorExists = errors,
            };
            reply.ErrorString = Resolve(r.State, TagTree.Full(req.ReferenceGroup, req.TagName), out TagRecord t, out int p);
            if (reply.ErrorString == null)
            {
                object value = TagTree.Get(t, p, 0);
                reply.Success = true;
                reply.ValueAsString = Convert.ToString(value, CultureInfo.InvariantCulture);
                reply.ValueAsFENREVELValue = new FENREVEL_Value(value);
                reply.Quality = Quality(r.State, t);
                reply.Timestamp = t.ValueChanged[p].ToString(CultureInfo.InvariantCulture);
            }
            return r.Reply(reply);
        }

        /// <summary>Duplicates the tag or group StringValue2 as StringValue1 (full names), a group with everything in it.</summary>
        [Command(402)]
        internal static byte[] Duplicate(Request r)
        {
            var req = r.Read<Ver_User_Pass_String_String>();
            string to = req.StringValue1 ?? "", from = req.StringValue2 ?? "";
            EngineState s = r.State;
            string error = null;
            if (to == "" || s.Tags.ContainsKey(to) || s.TagGroups.Contains(to))
                error = "Cannot duplicate as " + to + ": the name is blank or in use";
            else if (s.Tags.TryGetValue(from, out TagRecord tag))
                Copy(s, tag, to);
            else if (from != "" && s.TagGroups.Contains(from))
            {
                var groups = s.TagGroups.Where(g => TagTree.InGroup(g, from, true)).ToList();
                var tags = s.Tags.Where(kv => TagTree.InGroup(kv.Key, from, true)).ToList();
                TagTree.EnsureGroup(s, to);
                foreach (string g in groups)
                    TagTree.EnsureGroup(s, to + g.Substring(from.Length));
                foreach (var kv in tags)
                    Copy(s, kv.Value, to + kv.Key.Substring(from.Length));
            }
            else
                error = "Tag or group " + from + " does not exist";
            return r.Reply(new Result_And_ErrorString { Success = error == null, ErrorString = error ?? "" });
        }

        /// <summary>Writes values to tags ("Tag" or "Tag.Parameter"); the ones that do not exist are named in the error.</summary>
        [Command(361)]
        internal static byte[] WriteTagValues(Request r)
        {
            var req = r.Read<Write_Tag_Values>();
            string[] names = req.TagNames ?? new string[0];
            FENREVEL_Value[] values = req.FENREVELValues ?? new FENREVEL_Value[0];
            if (names.Length != values.Length)
                return r.Error("The tag names and values are not the same length");
            var missing = new List<string>();
            for (int i = 0; i < names.Length; i++)
            {
                if (Resolve(r.State, names[i], out TagRecord t, out int p) == null)
                    TagTree.Set(t, p, 0, values[i].GetValue());
                else
                    missing.Add(names[i]);
            }
            return missing.Count == 0 ? r.Ok() : r.Error("Tags do not exist: " + string.Join(", ", missing));
        }

        /// <summary>SecureGetTagNamesAndDataTypesByGroup: {"Success", full name, data type, ...} for the tags directly in the group.</summary>
        [Command(68, PackedReply = true)]
        internal static byte[] GetTagNamesAndDataTypesByGroup(Request r)
        {
            string group = r.Read<Ver_User_Pass_String>().StringValue ?? "";
            if (!TagsStructureHandlers.GroupExists(r.State, group))
                return r.Error("Group " + group + " does not exist");
            int q = TagTree.PropertyIndex("DataType");
            return r.Ok(r.State.Tags.Where(kv => TagTree.InGroup(kv.Key, group, false))
                .SelectMany(kv => new[] { kv.Key, TypeName(Convert.ToString(TagTree.Get(kv.Value, 0, q))) }).ToArray());
        }

        /// <summary>GetDriverInterfaceNamesAndTypes: the driver interfaces and their Driver.</summary>
        [Command(64, PackedReply = true)]
        internal static byte[] GetDriverInterfaceNamesAndTypes(Request r)
        {
            SectionStore s = r.State.Sections[SectionStore.DriverInterface];
            string[] names = s.Names();
            return r.Reply(new Strings_2_Result
            {
                Success = true,
                ErrorString = "",
                Strings1 = names,
                Strings2 = r.State.DriverTypes(),
            });
        }

        /// <summary>
        /// OneClickAutomation: one tag per item of the stand-in's OPC namespace below the branch chosen
        /// in the OPC (ReferencePath) or OPC UA (BaseNodeID) browse window, under GroupToAddTo, in
        /// subgroups that follow the branches. A tag that exists is updated.
        /// </summary>
        [Command(291)]
        internal static byte[] OneClickAutomation(Request r)
        {
            var req = r.Read<One_Click_Automation>();
            EngineState s = r.State;
            string prefix, source, error = null;
            if (req.AutomationType == "OPC")
            {
                prefix = string.IsNullOrEmpty(req.ReferencePath) ? "" : req.ReferencePath + ".";
                source = "OPC";
                if (!string.IsNullOrEmpty(req.NodeName) && !s.NetworkNodes.Contains(req.NodeName))
                    error = "Network node " + req.NodeName + " not found";
                else if (!s.OPCServers.Contains(req.ServeName))
                    error = "OPC server " + req.ServeName + " not found";
            }
            else if (req.AutomationType == "OPC UA")
            {
                string node = req.BaseNodeID ?? "";
                prefix = node == "" ? "" : (node.StartsWith("ns=2;s=", StringComparison.Ordinal) ? node.Substring(7) : node) + ".";
                source = "OPCUA";
                if (req.OPCUAServerName == null || !req.OPCUAServerName.StartsWith("opc.tcp://", StringComparison.OrdinalIgnoreCase))
                    error = "Invalid OPC UA server URL " + req.OPCUAServerName;
                else if (!s.Sections[SectionStore.DriverInterface].Exists(req.DriverInterface ?? ""))
                    error = "Driver interface " + req.DriverInterface + " does not exist";
            }
            else
                return r.Reply(new[] { "Error", "Unknown automation type " + req.AutomationType });
            string[] items = s.OPCItems.Keys.Where(id => id.StartsWith(prefix, StringComparison.Ordinal)).ToArray();
            if (error == null && items.Length == 0)
                error = "No OPC items below " + prefix.TrimEnd('.');
            if (error != null)
                return r.Reply(new[] { "Error", error });
            int added = 0;
            foreach (string id in items)
            {
                OPCItem item = s.OPCItems[id];
                string full = TagTree.Full(req.GroupToAddTo, id.Substring(prefix.Length));
                if (TagTree.AddTag(s, full))
                    added++;
                TagTree.Set(s, full, "Value", "DataSource", source);
                TagTree.Set(s, full, "Value", source == "OPC" ? "OPCItem" : "OPCUANodeID", source == "OPC" ? BrowseHandlers.ItemId(req.ServeName, id) : "ns=2;s=" + id);
                TagTree.Set(s, full, "Value", "DriverInterface", source == "OPC" ? "" : req.DriverInterface);
                TagTree.Set(s, full, "Value", "DataType", req.GetDataType ? (item.VarType == 11 ? "Boolean" : item.VarType == 3 ? "Integer" : "Double") : req.DataType ?? "Double");
                TagTree.Set(s, full, "Value", "PollingRate", req.GetUpdateRate ? 1.0 : req.UpdateRate);
                TagTree.Set(s, full, "Value", "Description", req.GetDescription ? item.Description : req.Description ?? "");
                TagTree.Set(s, full, "Value", "Units", req.GetUnits ? item.Units : req.Units ?? "");
                TagTree.Set(s, full, "Value", "HighRange", req.HighRange);
                TagTree.Set(s, full, "Value", "LowRange", req.LowRange);
                TagTree.Set(s, full, "Value", "TrendPoint", req.TrendPoint);
            }
            return r.Reply(new[] { "Success", added + " Tags added, " + (items.Length - added) + " Tags updated" });
        }

        /// <summary>The user interface engine's address options: {UseHttps, port}.</summary>
        [Command(405)]
        internal static byte[] GetUIEngineAddress(Request r)
        {
            return r.Reply(new[] { new FENREVEL_Value(r.State.Options["UIEngineUseHttps"]), new FENREVEL_Value(r.State.Options["UIEnginePort"]) });
        }

        /// <summary>A tag's value is good while the runtime runs and the stand-in holds the value itself (DataSource Value); it reaches no device.</summary>
        internal static bool Quality(EngineState s, TagRecord t)
        {
            return s.InRuntime && Convert.ToString(TagTree.Get(t, 0, TagTree.PropertyIndex("DataSource"))) == "Value";
        }

        /// <summary>The tag and parameter of "Tag" (its Value) or "Tag.Parameter"; null when found, else the error text.</summary>
        private static string Resolve(EngineState s, string name, out TagRecord t, out int p)
        {
            p = 0;
            if (s.Tags.TryGetValue(name ?? "", out t))
                return null;
            string tag = TagTree.GroupOf(name ?? "");
            p = TagTree.ParameterIndex(name?.Substring(Math.Min(name.Length, tag.Length + 1)));
            return p >= 0 && s.Tags.TryGetValue(tag, out t) ? null : "Tag " + name + " does not exist";
        }

        private static void Copy(EngineState s, TagRecord tag, string to)
        {
            TagTree.AddTag(s, to);
            foreach (var kv in tag.Values)
                s.Tags[to].Values[kv.Key] = kv.Value;
        }

        /// <summary>The engine's type name of a tag data type, as the tag browser reads it.</summary>
        private static string TypeName(string dataType)
        {
            switch (dataType)
            {
                case "Double": return "DoubleFloat";
                case "Single": return "SingleFloat";
                case "SByte": return "SByteInteger";
                case "Byte": return "ByteInteger";
                case "Short": return "ShortInteger";
                case "UShort": return "UShortInteger";
                case "Integer": return "IntegerNumber";
                case "UInteger": return "UIntegerNumber";
                case "Long": return "LongInteger";
                case "ULong": return "ULongInteger";
                case "Boolean": return "LogicalDiscrete";
                case "String": return "TextString";
                default: return dataType;
            }
        }
    }
}
