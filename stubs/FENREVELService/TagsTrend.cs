// A stand-in for the engine service: trend point and history tag lookup. Trend
// points are the tags with a parameter whose Trend Point is on; history names are the fields of the
// data logging groups (EngineState.Sections), each kept as "field|tag|type|length".
using System;
using System.Collections.Generic;
using System.Linq;
using BeldaTo;

namespace FENREVELService
{
    internal static class TagsTrendHandlers
    {
        /// <summary>GetTrendPointGroupNames: the groups directly in ReferenceGroup that hold trend points at any depth.</summary>
        [Command((int)EOASCommand.EOASCommand_SecureGetTrendPointGroupNames)]
        internal static byte[] GetTrendPointGroupNames(Request r)
        {
            var req = r.Read<Get_Group_Names>();
            if (!TagsStructureHandlers.GroupExists(r.State, req.ReferenceGroup))
                return r.Error("Group " + req.ReferenceGroup + " does not exist");
            return r.Ok(r.State.TagGroups.Where(g => TagTree.InGroup(g, req.ReferenceGroup, false)
                    && r.State.Tags.Any(kv => TagTree.InGroup(kv.Key, g, true) && TagTree.IsTrendPoint(kv.Value)))
                .Select(g => TagTree.Relative(g, req.ReferenceGroup)).ToArray());
        }

        /// <summary>GetTrendPointTagNames / GetAllTrendPointTagNames: the trend points in ReferenceGroup (and its subgroups).</summary>
        [Command((int)EOASCommand.EOASCommand_SecureGetTrendPointTagNames)]
        internal static byte[] GetTrendPointTagNames(Request r)
        {
            var req = r.Read<Get_Tag_Names>();
            if (!TagsStructureHandlers.GroupExists(r.State, req.ReferenceGroup))
                return r.Error("Group " + req.ReferenceGroup + " does not exist");
            return r.Ok(r.State.Tags.Where(kv => TagTree.InGroup(kv.Key, req.ReferenceGroup, req.GetAllTagNames) && TagTree.IsTrendPoint(kv.Value))
                .Select(kv => TagTree.Relative(kv.Key, req.ReferenceGroup)).ToArray());
        }

        /// <summary>ResetTrendXSamples: the stand-in keeps no trend samples, so it checks only that all tags named exist.</summary>
        [Command((int)EOASCommand.EOASCommand_SecureResetTrendXSamples)]
        internal static byte[] ResetTrendXSamples(Request r)
        {
            string[] names = r.Read<Ver_User_Pass_Strings>().StringValues ?? new string[0];
            string missing = names.FirstOrDefault(n => !r.State.Tags.ContainsKey(n));
            if (missing != null)
                return r.Error("Tag " + missing + " does not exist");
            return r.Ok();
        }

        /// <summary>GetTrendPointParameterNames: the parameters of a tag whose Trend Point is on.</summary>
        [Command(53)]
        internal static byte[] GetTrendPointParameterNames(Request r)
        {
            var req = r.Read<Get_Trend_Point_Parameter_Names>();
            return r.Reply(r.State.Tags.TryGetValue(TagTree.Full(req.ReferenceGroup, req.TagName), out TagRecord t)
                ? TagTree.TrendParameters(t) : new string[0]);
        }

        /// <summary>GetHistoryTagNames: the field names of a data logging group.</summary>
        [Command(166)]
        internal static byte[] GetHistoryTagNames(Request r)
        {
            string group = r.Read<Ver_User_Pass_String>().StringValue;
            var fields = (string[])r.State.Sections[SectionStore.DataLogging].Get(group, "Fields", out string error);
            if (error != null)
                return r.Error(error);
            return r.Ok(fields.Select(f => f.Split('|')[0]).ToArray());
        }

        /// <summary>GetHistoryTagNamesFromTagName: "group.field" of every data logging field that logs the tag (with its parameter).</summary>
        [Command(167)]
        internal static byte[] GetHistoryTagNamesFromTagName(Request r)
        {
            string tag = r.Read<Ver_User_Pass_String>().StringValue;
            SectionStore logging = r.State.Sections[SectionStore.DataLogging];
            var found = new List<string>();
            foreach (string group in logging.Names())
            {
                var fields = (string[])logging.Get(group, "Fields", out string unused);
                found.AddRange(fields.Select(f => f.Split('|')).Where(f => f.Length > 1 && f[1] == tag).Select(f => group + "." + f[0]));
            }
            return r.Ok(found.ToArray());
        }
    }
}
