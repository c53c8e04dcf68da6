// A stand-in for the engine service: tag parameters, properties and values, read
// and written in the in-memory tag configuration.
using System.Collections.Generic;
using System.Linq;
using BeldaTo;

namespace FENREVELService
{
    internal static class TagsParametersHandlers
    {
        /// <summary>GetTag_Parameter_Strings: the parameters every tag has.</summary>
        [Command(56)]
        internal static byte[] GetTagParameterStrings(Request r)
        {
            return r.Reply(TagTree.Parameters.Select(p => p[0]).ToArray());
        }

        /// <summary>GetParameter_Property_Strings: the properties every parameter has.</summary>
        [Command(57)]
        internal static byte[] GetParameterPropertyStrings(Request r)
        {
            return r.Reply(TagTree.Properties.Select(q => q[0]).ToArray());
        }

        /// <summary>
        /// GetTag_Parameter_Names: the names a client reads the tag by at runtime: the Value parameter's
        /// properties, then those of each alarm parameter that is enabled, prefixed with its name.
        /// </summary>
        [Command(50)]
        internal static byte[] GetTagParameterNames(Request r)
        {
            var req = r.Read<Version_String>();
            var names = new List<string>();
            if (r.State.Tags.TryGetValue(req.TheString ?? "", out TagRecord t))
            {
                names.AddRange(TagTree.Properties.Select(q => q[0]));
                foreach (string[] p in TagTree.Parameters.Skip(1).Where(p => TagTree.GetBool(t, p[0], "Enable")))
                    names.AddRange(TagTree.Properties.Select(q => p[0] + q[0]));
            }
            return r.Reply(names.ToArray());
        }

        /// <summary>GetTag_Parameter_Value: one Parameter.Property of TagName under ReferenceGroup.</summary>
        [Command(58, PackedReply = true)]
        internal static byte[] GetTagParameterValue(Request r)
        {
            var req = r.Read<Get_Tag_Parameter_Value>();
            string full = TagTree.Full(req.ReferenceGroup, req.TagName);
            string error = Find(r.State, full, req.ParameterName, out TagRecord t, out int p);
            int q = TagTree.PropertyIndex(req.PropertyName);
            if (error == null && q < 0)
                error = "Invalid Property " + req.PropertyName + " of Parameter " + req.ParameterName;
            if (error != null)
                return r.Reply(new Result_FENREVELValue { Result = "Error", ErrorString = error });
            return r.Reply(new Result_FENREVELValue { Result = "Success", FENREVELValue = new FENREVEL_Value(TagTree.Get(t, p, q)) });
        }

        /// <summary>GetTag_Parameter_Values: every property of one parameter, in GetParameter_Property_Strings order.</summary>
        [Command(60, PackedReply = true)]
        internal static byte[] GetTagParameterValues(Request r)
        {
            var req = r.Read<Get_Tag_Parameter_Value>();
            string full = TagTree.Full(req.ReferenceGroup, req.TagName);
            string error = Find(r.State, full, req.ParameterName, out TagRecord t, out int p);
            if (error != null)
                return r.Reply(new Result_FENREVELValues { Result = "Error", ErrorString = error });
            return r.Reply(new Result_FENREVELValues
            {
                Result = "Success",
                FENREVELValues = Enumerable.Range(0, TagTree.Properties.Length).Select(q => new FENREVEL_Value(TagTree.Get(t, p, q))).ToArray(),
            });
        }

        /// <summary>SetTag_Parameter_Value: one Parameter.Property of TagName under ReferenceGroup.</summary>
        [Command(55)]
        internal static byte[] SetTagParameterValue(Request r)
        {
            var req = r.Read<Set_Tag_Parameter_Value>();
            string full = TagTree.Full(req.ReferenceGroup, req.TagName);
            string error = TagTree.Set(r.State, full, req.ParameterName, req.PropertyName, req.FENREVELValue?.GetValue());
            return error == null ? r.Ok() : r.Error(error);
        }

        /// <summary>SetTag_Parameter_Values: parallel arrays of parameters, properties and values; all or none are set.</summary>
        [Command(54)]
        internal static byte[] SetTagParameterValues(Request r)
        {
            var req = r.Read<Set_Tag_Parameter_Values>();
            string[] parameters = req.ParameterNames ?? new string[0];
            string[] properties = req.PropertyNames ?? new string[0];
            FENREVEL_Value[] values = req.FENREVELValues ?? new FENREVEL_Value[0];
            if (parameters.Length != properties.Length || parameters.Length != values.Length)
                return r.Error("The Parameters, PropertyTypes and Values arrays differ in length");
            string full = TagTree.Full(req.ReferenceGroup, req.TagName);
            if (!r.State.Tags.TryGetValue(full, out TagRecord t))
                return r.Error("Tag " + full + " does not exist");
            for (int i = 0; i < parameters.Length; i++)
            {
                if (TagTree.ParameterIndex(parameters[i]) < 0 || TagTree.PropertyIndex(properties[i]) < 0)
                    return r.Error("Invalid Parameter " + parameters[i] + " or Property " + properties[i]);
            }
            for (int i = 0; i < parameters.Length; i++)
                TagTree.Set(t, TagTree.ParameterIndex(parameters[i]), TagTree.PropertyIndex(properties[i]), values[i]?.GetValue());
            return r.Ok();
        }

        /// <summary>
        /// GetTagProperties: a header row of the desired columns (header order), then one row per tag
        /// asked for by name or group (all tags when neither is given), as values or CSV strings.
        /// </summary>
        [Command(70, PackedReply = true)]
        internal static byte[] GetTagProperties(Request r)
        {
            var req = r.Read<Get_Tag_Properties>();
            string[] names = req.TagNames ?? new string[0];
            string[] groups = req.ReferenceGroups ?? new string[0];
            string[] cols = TagTree.SelectColumns(req.DesiredColumns);
            var rows = new List<object[]> { cols.Cast<object>().ToArray() };
            string missing = names.FirstOrDefault(n => !r.State.Tags.ContainsKey(n));
            if (missing != null)
                return r.Reply(new Result_Rows_FENREVEL_Values { Result = "Error", ErrorString = "Tag " + missing + " does not exist" });
            foreach (var kv in r.State.Tags)
            {
                if ((names.Length > 0 || groups.Length > 0) && !names.Contains(kv.Key) && !groups.Any(g => TagTree.InGroup(kv.Key, g, true)))
                    continue;
                rows.Add(cols.Select(c => TagTree.Cell(kv.Key, kv.Value, c)).ToArray());
            }
            var reply = new Result_Rows_FENREVEL_Values { Result = "Success", ReturnAsObjects = req.GetAsValues };
            if (req.GetAsValues)
                reply.RowsOfFENREVELValues = rows.Select(row => new Array_of_FENREVEL_Values(row.Select(v => new FENREVEL_Value(v)).ToArray())).ToArray();
            else
                reply.StringValues = rows.Select(Csv.Line).ToArray();
            return r.Reply(reply);
        }

        /// <summary>SetTagProperties: rows of values under a header row; tags that do not exist are added.</summary>
        [Command(100)]
        internal static byte[] SetTagProperties(Request r)
        {
            var req = r.Read<Set_Values>();
            object[][] rows = (req.RowsOfFENREVELValues ?? new Array_of_FENREVEL_Values[0])
                .Select(a => (a.FENREVELValues ?? new FENREVEL_Value[0]).Select(v => v.GetValue()).ToArray()).ToArray();
            return r.Reply(TagTree.Import(r.State, rows.FirstOrDefault(), rows.Skip(1), false));
        }

        /// <summary>
        /// GetTagsAndParameters: {1, {group, {tag, values of the columns asked for...}, ...}, ...} for
        /// GroupName and every group under it that holds tags.
        /// </summary>
        [Command(42)]
        internal static byte[] GetTagsAndParameters(Request r)
        {
            var req = r.Read<Ver_User_Pass_String_Strings>();
            string start = req.StringValue ?? "";
            string[] cols = req.StringValues ?? new string[0];
            var reply = new List<FENREVEL_Value> { new FENREVEL_Value(1) };
            string bad = cols.FirstOrDefault(c => !TagTree.TryColumn(c, out _, out _));
            if (!TagsStructureHandlers.GroupExists(r.State, start))
                return ErrorValues(r, "Group " + start + " does not exist");
            if (bad != null)
                return ErrorValues(r, "Invalid Parameter " + bad);
            var inScope = r.State.Tags.Where(kv => TagTree.InGroup(kv.Key, start, true));
            foreach (var group in inScope.GroupBy(kv => TagTree.GroupOf(kv.Key)))
            {
                var entry = new List<object> { group.Key };
                foreach (var kv in group)
                    entry.Add(new object[] { TagTree.Relative(kv.Key, group.Key) }.Concat(cols.Select(c => TagTree.Cell(kv.Key, kv.Value, c) ?? "")).ToArray());
                reply.Add(new FENREVEL_Value(entry.ToArray()));
            }
            return r.Reply(reply.ToArray());
        }

        /// <summary>GetTagValuesByGroup: {"Success", tag, value, tag, value...} for the tags directly in the group.</summary>
        [Command(43)]
        internal static byte[] GetTagValuesByGroup(Request r)
        {
            var req = r.Read<Ver_User_Pass_String>();
            string group = req.StringValue ?? "";
            var reply = new List<FENREVEL_Value> { new FENREVEL_Value("Success") };
            if (!TagsStructureHandlers.GroupExists(r.State, group))
                return ErrorValues(r, "Group " + group + " does not exist");
            foreach (var kv in r.State.Tags.Where(kv => TagTree.InGroup(kv.Key, group, false)))
            {
                reply.Add(new FENREVEL_Value(TagTree.Relative(kv.Key, group)));
                reply.Add(new FENREVEL_Value(TagTree.Get(kv.Value, 0, 0)));
            }
            return r.Reply(reply.ToArray());
        }

        /// <summary>Finds a tag and a parameter of it; null when both are there, else the error message.</summary>
        private static string Find(EngineState s, string full, string parameter, out TagRecord t, out int p)
        {
            p = TagTree.ParameterIndex(parameter);
            if (!s.Tags.TryGetValue(full, out t))
                return "Tag " + full + " does not exist";
            return p < 0 ? "Invalid Parameter " + parameter : null;
        }

        private static byte[] ErrorValues(Request r, string message)
        {
            return r.Reply(new[] { new FENREVEL_Value("Error"), new FENREVEL_Value(message) });
        }
    }
}
