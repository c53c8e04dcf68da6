// A stand-in for the engine service: tags and groups served from the in-memory tag
// configuration: add, remove, list and rename, and the lookup of tags by the TagID of their Value;
// also the legacy tag listing of the program's watch window.
using System;
using System.Collections.Generic;
using System.Linq;
using BeldaTo;

namespace FENREVELService
{
    internal static class TagsStructureHandlers
    {
        /// <summary>AddTag: Name under ReferenceGroup; the groups on the way are created.</summary>
        [Command(45)]
        internal static byte[] AddTag(Request r)
        {
            var req = r.Read<Add_Tag_Group>();
            if (string.IsNullOrEmpty(req.Name))
                return r.Error("The Tag name is blank");
            string full = TagTree.Full(req.ReferenceGroup, req.Name);
            if (!TagTree.AddTag(r.State, full))
                return r.Error("Tag " + full + " already exists");
            return r.Ok();
        }

        /// <summary>RemoveTag: Name under ReferenceGroup.</summary>
        [Command(46)]
        internal static byte[] RemoveTag(Request r)
        {
            var req = r.Read<Add_Tag_Group>();
            string full = TagTree.Full(req.ReferenceGroup, req.Name);
            if (!r.State.Tags.Remove(full))
                return r.Error("Tag " + full + " does not exist");
            return r.Ok();
        }

        /// <summary>RemoveTags: full tag names; the ones that exist are removed, the others named in the error.</summary>
        [Command(47)]
        internal static byte[] RemoveTags(Request r)
        {
            var req = r.Read<Ver_User_Pass_Strings>();
            var missing = new List<string>();
            foreach (string name in req.StringValues ?? new string[0])
                if (!r.State.Tags.Remove(name))
                    missing.Add(name);
            return missing.Count == 0 ? r.Ok() : r.Error("Tags do not exist: " + string.Join(", ", missing));
        }

        /// <summary>DeleteAllTags: empties the tag configuration.</summary>
        [Command(71)]
        internal static byte[] DeleteAllTags(Request r)
        {
            r.State.Tags.Clear();
            r.State.TagGroups.Clear();
            return r.Ok();
        }

        /// <summary>GetTagNames / GetAllTagNames: the tags in ReferenceGroup relative to it, or in it and all its subgroups with full names.</summary>
        [Command(48, PackedReply = true)]
        internal static byte[] GetTagNames(Request r)
        {
            var req = r.Read<Get_Tag_Names>();
            if (!GroupExists(r.State, req.ReferenceGroup))
                return r.Error("Group " + req.ReferenceGroup + " does not exist");
            return r.Ok(r.State.Tags.Keys.Where(k => TagTree.InGroup(k, req.ReferenceGroup, req.GetAllTagNames))
                .Select(k => req.GetAllTagNames ? k : TagTree.Relative(k, req.ReferenceGroup)).ToArray());
        }

        /// <summary>The legacy call of the watch window's group add, {1, user, password, ReferenceGroup}: {"Success", the group's tags...}.</summary>
        [Legacy("SecureGetTagNames")]
        internal static object[] LegacyGetTagNames(LegacyRequest r)
        {
            string group = r.Args.Length > 3 ? Convert.ToString(r.Args[3]) : "";
            if (!GroupExists(r.State, group))
                return new[] { "Error", "Group " + group + " does not exist" };
            return new[] { "Success" }.Concat(r.State.Tags.Keys.Where(k => TagTree.InGroup(k, group, false)).Select(k => TagTree.Relative(k, group))).ToArray();
        }

        /// <summary>GetTagsAndProperties: the common properties of the tags in ReferenceGroup (and its subgroups).</summary>
        [Command(49, PackedReply = true)]
        internal static byte[] GetTagsAndProperties(Request r)
        {
            var req = r.Read<Get_Tags_And_Properties>();
            var reply = new Tags_And_Properties();
            if (!GroupExists(r.State, req.ReferenceGroup))
            {
                reply.Result = "Error";
                reply.ErrorString = "Group " + req.ReferenceGroup + " does not exist";
                return r.Reply(reply);
            }
            reply.TagsAndProps = r.State.Tags.Where(kv => TagTree.InGroup(kv.Key, req.ReferenceGroup, req.GetAllTagNames))
                .Select(kv => new Tag_And_Properties
                {
                    TagName = TagTree.Relative(kv.Key, req.ReferenceGroup),
                    DataType = Convert.ToString(TagTree.Get(kv.Value, 0, TagTree.PropertyIndex("DataType"))),
                    IsTrendPoint = TagTree.IsTrendPoint(kv.Value),
                    IsHighHighAlarmLimit = TagTree.GetBool(kv.Value, "HighHighAlarm", "Enable"),
                    IsHighAlarmLimit = TagTree.GetBool(kv.Value, "HighAlarm", "Enable"),
                    IsLowAlarmLimit = TagTree.GetBool(kv.Value, "LowAlarm", "Enable"),
                    IsLowLowAlarmLimit = TagTree.GetBool(kv.Value, "LowLowAlarm", "Enable"),
                    IsDigitalAlarmLimit = TagTree.GetBool(kv.Value, "DigitalAlarm", "Enable"),
                    IsROCAlarmLimit = TagTree.GetBool(kv.Value, "ROCAlarm", "Enable"),
                    HighRange = Convert.ToDouble(TagTree.Get(kv.Value, 0, TagTree.PropertyIndex("HighRange"))),
                    LowRange = Convert.ToDouble(TagTree.Get(kv.Value, 0, TagTree.PropertyIndex("LowRange"))),
                }).ToArray();
            reply.Result = "Success";
            return r.Reply(reply);
        }

        /// <summary>AddGroup: Name under ReferenceGroup.</summary>
        [Command((int)FENREVELPacket.CommandNumbers.OP__Add_Group)]
        internal static byte[] AddGroup(Request r)
        {
            var req = r.Read<Add_Tag_Group>();
            if (string.IsNullOrEmpty(req.Name))
                return r.Error("The Group name is blank");
            string full = TagTree.Full(req.ReferenceGroup, req.Name);
            if (r.State.TagGroups.Contains(full))
                return r.Error("Group " + full + " already exists");
            TagTree.EnsureGroup(r.State, full);
            return r.Ok();
        }

        /// <summary>RemoveGroup: the group with its subgroups and tags.</summary>
        [Command((int)FENREVELPacket.CommandNumbers.OP__Remove_Group)]
        internal static byte[] RemoveGroup(Request r)
        {
            var req = r.Read<Add_Tag_Group>();
            string full = TagTree.Full(req.ReferenceGroup, req.Name);
            if (!r.State.TagGroups.Contains(full))
                return r.Error("Group " + full + " does not exist");
            r.State.TagGroups.RemoveWhere(g => g == full || TagTree.InGroup(g, full, true));
            foreach (string tag in r.State.Tags.Keys.Where(k => TagTree.InGroup(k, full, true)).ToList())
                r.State.Tags.Remove(tag);
            return r.Ok();
        }

        /// <summary>RenameGroup: OldGroupName to NewGroupName under ReferenceGroup, with everything in it.</summary>
        [Command((int)FENREVELPacket.CommandNumbers.OP__Rename_Group)]
        internal static byte[] RenameGroup(Request r)
        {
            var req = r.Read<Rename_Tag_Group>();
            if (string.IsNullOrEmpty(req.NewGroupName))
                return r.Error("The new Group name is blank");
            string from = TagTree.Full(req.ReferenceGroup, req.OldGroupName);
            string to = TagTree.Full(req.ReferenceGroup, req.NewGroupName);
            if (!r.State.TagGroups.Contains(from))
                return r.Error("Group " + from + " does not exist");
            if (r.State.TagGroups.Contains(to))
                return r.Error("Group " + to + " already exists");
            foreach (string g in r.State.TagGroups.Where(g => g == from || TagTree.InGroup(g, from, true)).ToList())
            {
                r.State.TagGroups.Remove(g);
                r.State.TagGroups.Add(to + g.Substring(from.Length));
            }
            foreach (var kv in r.State.Tags.Where(kv => TagTree.InGroup(kv.Key, from, true)).ToList())
            {
                r.State.Tags.Remove(kv.Key);
                r.State.Tags[to + kv.Key.Substring(from.Length)] = kv.Value;
            }
            return r.Ok();
        }

        /// <summary>GetGroupNames: the groups directly in ReferenceGroup; at Version 3 (the tags page) as GroupNQs with their quality, with the root's entry when ReferenceGroup is the root.</summary>
        [Command((int)FENREVELPacket.CommandNumbers.OP__Get_Group_Names)]
        internal static byte[] GetGroupNames(Request r)
        {
            var req = r.Read<Get_Group_Names>();
            bool nq = req.Version >= 3;
            if (!GroupExists(r.State, req.ReferenceGroup))
                return nq ? r.Reply(new Get_GroupNQsResult { ErrorString = "Group " + req.ReferenceGroup + " does not exist" })
                    : r.Error("Group " + req.ReferenceGroup + " does not exist");
            var groups = r.State.TagGroups.Where(g => TagTree.InGroup(g, req.ReferenceGroup, false));
            if (!nq)
                return r.Ok(groups.Select(g => TagTree.Relative(g, req.ReferenceGroup)).ToArray());
            string[] bad = r.State.Tags.Where(t => !TagsProgramHandlers.Quality(r.State, t.Value)).Select(t => t.Key).ToArray();
            var entries = groups.Select(g => ConnectHandlers.GroupQuality(g, bad));
            if (string.IsNullOrEmpty(req.ReferenceGroup))
                entries = new[] { ConnectHandlers.RootQuality(bad) }.Concat(entries);
            return r.Reply(new Get_GroupNQsResult { Success = true, ErrorString = "", GroupNQs = entries.ToArray() });
        }

        /// <summary>GetTagNamesFromTagID: the full names of the tags whose Value.TagID is the one asked for.</summary>
        [Command(305)]
        internal static byte[] GetTagNamesFromTagID(Request r)
        {
            var req = r.Read<Ver_User_Pass_String>();
            return r.Ok(TagsWithID(r.State, req.StringValue));
        }

        /// <summary>GetTagNamesFromTagIDs: for each TagID asked for, in order, the tags that carry it.</summary>
        [Command(306)]
        internal static byte[] GetTagNamesFromTagIDs(Request r)
        {
            var req = r.Read<Ver_User_Pass_Strings>();
            var reply = new Get_Tag_Names_From_Tag_IDs_Result { Success = true };
            reply.ArrayOfStringArrays = (req.StringValues ?? new string[0]).Select(id => new Strings_Array { Strings = TagsWithID(r.State, id) }).ToArray();
            return r.Reply(reply);
        }

        private static string[] TagsWithID(EngineState s, string id)
        {
            int q = TagTree.PropertyIndex("TagID");
            return s.Tags.Where(kv => Convert.ToString(TagTree.Get(kv.Value, 0, q)) == id).Select(kv => kv.Key).ToArray();
        }

        /// <summary>Whether a group path names the root or a group that exists.</summary>
        internal static bool GroupExists(EngineState s, string group)
        {
            return string.IsNullOrEmpty(group) || s.TagGroups.Contains(group);
        }
    }
}
