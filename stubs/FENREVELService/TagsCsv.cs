// A stand-in for the engine service: tag CSV export and import and tag configuration files.
// A configuration file is the tag configuration in protobuf, at a path on this host, with the
// driver interfaces the tags read from (the program's Drivers page saves and loads the same file); and the
// legacy tag CSV strings of the program's watch window.
using System;
using System.IO;
using System.Linq;
using BeldaTo;
using ProtoBuf;

namespace FENREVELService
{
    internal static class TagsCsvHandlers
    {
        /// <summary>TagCSVHeaderString: the columns of the tag CSV.</summary>
        [Command(102)]
        internal static byte[] TagCSVHeaderString(Request r)
        {
            string[] cols = TagTree.Columns();
            return r.Reply(new CSV_Header_String { Version = 1, Header = Csv.Line(cols), Columns = cols });
        }

        /// <summary>TagCSVExport(WithDesiredColumns): one CSV row per tag, of the columns asked for (all when none).</summary>
        [Command(66, PackedReply = true)]
        internal static byte[] TagCSVExport(Request r)
        {
            var req = r.Read<Ver_User_Pass_Strings>();
            return r.Ok(Rows(r.State, "", req.StringValues));
        }

        /// <summary>TagCSVExportByGroup: the rows of the tags in a group and its subgroups, of the columns asked for (all when none).</summary>
        [Command(69, PackedReply = true)]
        internal static byte[] TagCSVExportByGroup(Request r)
        {
            var req = r.Read<Ver_User_Pass_String_Strings>();
            if (!TagsStructureHandlers.GroupExists(r.State, req.StringValue))
                return r.Error("Group " + req.StringValue + " does not exist");
            return r.Ok(Rows(r.State, req.StringValue, req.StringValues));
        }

        /// <summary>TagCSVImport: a header line, then one line per tag to add or update.</summary>
        [Command(99)]
        internal static byte[] TagCSVImport(Request r)
        {
            var req = r.Read<Ver_User_Pass_Strings>();
            object[][] lines = (req.StringValues ?? new string[0]).Select(l => Csv.Split(l).Cast<object>().ToArray()).ToArray();
            return r.Reply(TagTree.Import(r.State, lines.FirstOrDefault(), lines.Skip(1), true));
        }

        /// <summary>SaveTagConfiguration: writes the tag configuration to a file on this host.</summary>
        [Command(78)]
        internal static byte[] SaveTagConfiguration(Request r)
        {
            var req = r.Read<Ver_User_Pass_String>();
            var file = new TagConfigurationFile();
            file.Groups = r.State.TagGroups.ToArray();
            file.Tags = r.State.Tags.Select(kv => new TagConfigurationEntry
            {
                Name = kv.Key,
                Keys = kv.Value.Values.Keys.ToArray(),
                Values = kv.Value.Values.Values.Select(v => new FENREVEL_Value(v)).ToArray(),
            }).ToArray();
            SectionStore drivers = r.State.Sections[SectionStore.DriverInterface];
            file.DriverInterfaces = new[] { drivers.Header() }.Concat(drivers.Export()).ToArray();
            try
            {
                using (var stream = File.Create(FileHandlers.ConfigFile(req.StringValue ?? "")))
                    Serializer.Serialize(stream, file);
            }
            catch (Exception ex)
            {
                return r.Error("Error saving Tag Configuration to " + req.StringValue + ": " + ex.Message);
            }
            r.State.LastUsedPaths["Tags"] = req.StringValue;
            return r.Ok();
        }

        /// <summary>LoadTagConfiguration: replaces the tag configuration with the one in a file on this host.</summary>
        [Command(80)]
        internal static byte[] LoadTagConfiguration(Request r)
        {
            var req = r.Read<Ver_User_Pass_String>();
            TagConfigurationFile file;
            try
            {
                using (var stream = File.OpenRead(FileHandlers.ConfigFile(req.StringValue ?? "")))
                    file = Serializer.Deserialize<TagConfigurationFile>(stream);
            }
            catch (Exception ex)
            {
                return r.Error("Error loading Tag Configuration from " + req.StringValue + ": " + ex.Message);
            }
            r.State.TagGroups.Clear();
            r.State.Tags.Clear();
            foreach (string g in file.Groups ?? new string[0])
                r.State.TagGroups.Add(g);
            foreach (TagConfigurationEntry e in file.Tags ?? new TagConfigurationEntry[0])
            {
                var t = new TagRecord();
                string[] keys = e.Keys ?? new string[0];
                for (int i = 0; i < keys.Length; i++)
                    t.Values[keys[i]] = e.Values[i].GetValue();
                r.State.Tags[e.Name] = t;
            }
            if (file.DriverInterfaces != null)
            {
                r.State.Sections[SectionStore.DriverInterface].Clear();
                r.State.Sections[SectionStore.DriverInterface].Import(file.DriverInterfaces, out string unused);
            }
            r.State.LastUsedPaths["Tags"] = req.StringValue;
            return r.Ok();
        }

        /// <summary>The legacy call of the watch window's tag search, {1 or 2, user, password[, columns]}: {"Success", rows...}.</summary>
        [Legacy("SecureGetCSVTagStrings")]
        internal static object[] LegacyTagCSVStrings(LegacyRequest r)
        {
            return new[] { "Success" }.Concat(Rows(r.State, "", r.Args.Length > 3 ? r.Args[3] as string[] : null)).ToArray();
        }

        /// <summary>The CSV rows of the tags in group and its subgroups, of the columns asked for.</summary>
        private static string[] Rows(EngineState s, string group, string[] desired)
        {
            string[] cols = TagTree.SelectColumns(desired);
            return s.Tags.Where(kv => TagTree.InGroup(kv.Key, group, true))
                .Select(kv => Csv.Line(cols.Select(c => TagTree.Cell(kv.Key, kv.Value, c)))).ToArray();
        }
    }

    /// <summary>A tag configuration file: the groups, each tag with the values set on it, and the driver interfaces as CSV lines.</summary>
    [ProtoContract]
    internal class TagConfigurationFile
    {
        [ProtoMember(1)]
        internal string[] Groups { get; set; }

        [ProtoMember(2)]
        internal TagConfigurationEntry[] Tags { get; set; }

        [ProtoMember(3)]
        internal string[] DriverInterfaces { get; set; }
    }

    [ProtoContract]
    internal class TagConfigurationEntry
    {
        [ProtoMember(1)]
        internal string Name { get; set; }

        [ProtoMember(2)]
        internal string[] Keys { get; set; }

        [ProtoMember(3)]
        internal FENREVEL_Value[] Values { get; set; }
    }
}
