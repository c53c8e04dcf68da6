// A stand-in for the engine service: the commands of the configuration sections,
// served from the SectionStores in EngineState.Sections. Sections that share a request
// shape share one handler; the command number picks the section.
using System.Collections.Generic;
using System.Linq;
using BeldaTo;
using static BeldaTo.BK_CMD_O;
using static BeldaTo.CommandList;
using static BeldaTo.FENREVELFunctions.FENREVELCommandsVer2;
using static BeldaTo.Function_EnumIndex;

namespace FENREVELService
{
    internal static class SectionsCommands
    {
        // Command number (plain form; the packed N+1000 form comes here as N) -> section.
        private static readonly Dictionary<int, string> s_Sections = new Dictionary<int, string>();

        static SectionsCommands()
        {
            Map(SectionStore.DataLogging, 148, 151, 155, 163, 164, 165, 158, (int)SecureSetDB_Parameter_Values, (int)DataLoggingCSVHeaderString, 186, 172,
                (int)SecureSaveDBConfiguration, (int)SecureLoadDBConfiguration, 159, 160, 161, (int)SecureAddDataLoggingTagAliases);
            Map(SectionStore.AlarmLogging, 232, 233, 235, 238, f_Get_Parameter_Value, f_Get_Parameter_Values, f_Set_Parameter_Value, f_Set_Parameter_Values, 242, 243, 241, 91, 92);
            Map(SectionStore.AlarmNotification, 244, (int)RemoveAlarmNotification, 251, (int)GetAlarmNotification_ParameterType_Strings,
                (int)GetAlarmNotification_Parameter_Value, (int)GetAlarmNotification_Parameter_Values, 253, 252, 258, 259, 257, 93, 94);
            Map(SectionStore.Recipe, 220, (int)eCMD_300_Series_Remove_Recipe_Group, 223, (int)eCMD_300_Series_Get_Recipe_Param_Type_Strings,
                (int)eCMD_300_Series_Get_Recipe_Parameter_Value, (int)eCMD_300_Series_Get_Recipe_Param_Values, 225, 224, 230, 231, 229, 97, 98);
            Map(SectionStore.Report, 260, 261, 267, 268, 265, 264, 270, 269, 95, 96);
            Map(SectionStore.UDPBroadcast, 182, 187, 173, 82, 86);
            Map(SectionStore.UDPReceive, 183, 188, 174, 83, 87);
            Map(SectionStore.RemoteSCADAHosting, 181, 189, 175, 84, 85);
            Map(SectionStore.AEOPCServers, 149, 152, 156, 150, 184, 194, 176, 88, 89);
            Map(SectionStore.DriverInterface, 169, 170, 168, 209, 210, 185, 208, 179);
            Map(SectionStore.DataRoute, 388, 389);
            Map(SectionStore.SecurityGroups, 116, 117);
        }

        private static void Map(string section, params int[] commands)
        {
            foreach (int c in commands)
                s_Sections.Add(c, section);
        }

        private static SectionStore Section(Request r)
        {
            return r.State.Sections[s_Sections[r.Packet.CommandNumber % 1000]];
        }

        [Command(148)]
        [Command(232)]
        [Command(244)]
        [Command(220)]
        [Command(260)]
        internal static byte[] AddGroup(Request r)
        {
            string group = r.Read<Ver_User_Pass_String>().StringValue;
            SectionStore s = Section(r);
            return Done(r, s.Add(group));
        }

        [Command(151)]
        [Command(233)]
        [Command((int)RemoveAlarmNotification)]
        [Command((int)eCMD_300_Series_Remove_Recipe_Group)]
        [Command(261)]
        [Command(152)]
        [Command(169)]
        internal static byte[] RemoveGroup(Request r)
        {
            string group = r.Read<Ver_User_Pass_String>().StringValue;
            SectionStore s = Section(r);
            return Done(r, s.Remove(group));
        }

        /// <summary>Group names: {"Success", names...}.</summary>
        [Command(155)]
        [Command(235)]
        [Command(251)]
        [Command(223)]
        [Command(156)]
        [Command(170)]
        internal static byte[] GroupNames(Request r)
        {
            SectionStore s = Section(r);
            return r.Reply(new[] { "Success" }.Concat(s.Names()).ToArray());
        }

        /// <summary>The parameter names, in the order the values come in: a bare string[].</summary>
        [Command(163)]
        [Command(238)]
        [Command((int)GetAlarmNotification_ParameterType_Strings)]
        [Command((int)eCMD_300_Series_Get_Recipe_Param_Type_Strings)]
        [Command(168)]
        internal static byte[] ParameterStrings(Request r)
        {
            return r.Reply(Section(r).Parameters);
        }

        [Command(164, PackedReply = true)]
        [Command(f_Get_Parameter_Value, PackedReply = true)]
        [Command((int)GetAlarmNotification_Parameter_Value, PackedReply = true)]
        [Command((int)eCMD_300_Series_Get_Recipe_Parameter_Value, PackedReply = true)]
        [Command(267, PackedReply = true)]
        internal static byte[] GetValue(Request r)
        {
            var req = r.Read<Get_Parameter_Value>();
            SectionStore s = Section(r);
            object value = s.Get(req.GroupName, req.ParameterName, out string error);
            if (error != null)
                return r.Reply(new Result_FENREVELValue { Result = "Error", ErrorString = error });
            return r.Reply(new Result_FENREVELValue { Result = "Success", ErrorString = "", FENREVELValue = new FENREVEL_Value(value) });
        }

        [Command(165, PackedReply = true)]
        [Command(f_Get_Parameter_Values, PackedReply = true)]
        [Command((int)GetAlarmNotification_Parameter_Values, PackedReply = true)]
        [Command((int)eCMD_300_Series_Get_Recipe_Param_Values, PackedReply = true)]
        [Command(268, PackedReply = true)]
        internal static byte[] GetValues(Request r)
        {
            var req = r.Read<Get_Parameter_Values>();
            SectionStore s = Section(r);
            object[] values = s.GetAll(req.GroupName, out string error);
            if (error != null)
                return r.Reply(new Result_FENREVELValues { Result = "Error", ErrorString = error });
            return r.Reply(new Result_FENREVELValues { Result = "Success", ErrorString = "", FENREVELValues = values.Select(v => new FENREVEL_Value(v)).ToArray() });
        }

        [Command(158)]
        [Command(f_Set_Parameter_Value)]
        [Command(253)]
        [Command(225)]
        [Command(265)]
        internal static byte[] SetValue(Request r)
        {
            var req = r.Read<Set_Parameter_Value>();
            SectionStore s = Section(r);
            return Done(r, s.Set(req.GroupName, new[] { req.ParameterName }, new[] { req.FENREVELValue?.GetValue() }));
        }

        [Command((int)SecureSetDB_Parameter_Values)]
        [Command(f_Set_Parameter_Values)]
        [Command(252)]
        [Command(224)]
        [Command(264)]
        internal static byte[] SetValues(Request r)
        {
            var req = r.Read<Set_Parameter_Values>();
            SectionStore s = Section(r);
            return Done(r, s.Set(req.GroupName, req.ParameterNames ?? new string[0], (req.FENREVELValues ?? new FENREVEL_Value[0]).Select(v => v?.GetValue()).ToArray()));
        }

        /// <summary>The CSV header: a bare string.</summary>
        [Command((int)DataLoggingCSVHeaderString)]
        [Command(242)]
        [Command(258)]
        [Command(230)]
        [Command(270)]
        [Command(182)]
        [Command(183)]
        [Command(181)]
        [Command(184)]
        [Command(185)]
        internal static byte[] CSVHeader(Request r)
        {
            return r.Reply(Section(r).Header());
        }

        /// <summary>CSV export: {"Success", lines...}.</summary>
        [Command(186, PackedReply = true)]
        [Command(243, PackedReply = true)]
        [Command(259, PackedReply = true)]
        [Command(231, PackedReply = true)]
        [Command(194, PackedReply = true)]
        [Command(208, PackedReply = true)]
        internal static byte[] CSVExport(Request r)
        {
            SectionStore s = Section(r);
            return r.Reply(new[] { "Success" }.Concat(s.Export()).ToArray());
        }

        /// <summary>CSV export of the sections the callers read as the lines themselves (no status word).</summary>
        [Command(187, PackedReply = true)]
        [Command(188, PackedReply = true)]
        [Command(189, PackedReply = true)]
        internal static byte[] CSVExportLines(Request r)
        {
            return r.Reply(Section(r).Export());
        }

        /// <summary>CSV import: {"Success", summary}.</summary>
        [Command(172)]
        [Command(241)]
        [Command(257)]
        [Command(229)]
        [Command(269)]
        [Command(173)]
        [Command(174)]
        [Command(175)]
        [Command(176)]
        [Command(179)]
        internal static byte[] CSVImport(Request r)
        {
            string[] lines = r.Read<Ver_User_Pass_Strings>().StringValues;
            SectionStore s = Section(r);
            string summary = s.Import(lines, out string error);
            return error != null ? r.Error(error) : r.Ok(summary);
        }

        [Command((int)SecureSaveDBConfiguration)]
        [Command(91)]
        [Command(93)]
        [Command(97)]
        [Command(82)]
        [Command(83)]
        [Command(84)]
        [Command(88)]
        [Command(95)]
        [Command(388)]
        [Command(116)]
        internal static byte[] SaveConfiguration(Request r)
        {
            string path = r.Read<Ver_User_Pass_String>().StringValue;
            SectionStore s = Section(r);
            string error = s.Save(path);
            if (error == null)
                r.State.LastUsedPaths[s_Sections[r.Packet.CommandNumber % 1000]] = path;
            return Done(r, error);
        }

        [Command((int)SecureLoadDBConfiguration)]
        [Command(92)]
        [Command(94)]
        [Command(98)]
        [Command(86)]
        [Command(87)]
        [Command(85)]
        [Command(89)]
        [Command(96)]
        [Command(389)]
        [Command(117)]
        internal static byte[] LoadConfiguration(Request r)
        {
            string path = r.Read<Ver_User_Pass_String>().StringValue;
            SectionStore s = Section(r);
            string error = s.Load(path);
            if (error == null)
                r.State.LastUsedPaths[s_Sections[r.Packet.CommandNumber % 1000]] = path;
            return Done(r, error);
        }

        /// <summary>Data logging fields, each kept in the group's Fields as "field|tag|type|length".</summary>
        [Command(159)]
        internal static byte[] AddDataLoggingField(Request r)
        {
            var req = r.Read<Add_DBField>();
            return AddEntries(r, req.GroupName, "Fields", new[] { req.FieldName }, new[] { req.FieldName + "|" + req.TagName + "|" + req.DataType + "|" + req.StringLength });
        }

        [Command(160)]
        internal static byte[] AddDataLoggingFields(Request r)
        {
            var req = r.Read<Add_DBFields>();
            string[] names = req.FieldNames ?? new string[0];
            if ((req.TagNames ?? new string[0]).Length != names.Length || (req.DataTypes ?? new string[0]).Length != names.Length || (req.StringLengths ?? new int[0]).Length != names.Length)
                return r.Error("The field names, tag names, data types and string lengths differ in number");
            return AddEntries(r, req.GroupName, "Fields", names, names.Select((n, i) => n + "|" + req.TagNames[i] + "|" + req.DataTypes[i] + "|" + req.StringLengths[i]).ToArray());
        }

        /// <summary>Data logging tag aliases, each kept in the group's TagAliases as "tag|alias".</summary>
        [Command(161)]
        internal static byte[] AddDataLoggingTagAlias(Request r)
        {
            var req = r.Read<Add_Tag_Alias>();
            return AddEntries(r, req.GroupName, "TagAliases", new[] { req.TagName }, new[] { req.TagName + "|" + req.TagAlias });
        }

        [Command((int)SecureAddDataLoggingTagAliases)]
        internal static byte[] AddDataLoggingTagAliases(Request r)
        {
            var req = r.Read<Add_Tag_Aliases>();
            string[] tags = req.TagNames ?? new string[0];
            if ((req.TagAliases ?? new string[0]).Length != tags.Length)
                return r.Error("The tag names and tag aliases differ in number");
            return AddEntries(r, req.GroupName, "TagAliases", tags, tags.Select((t, i) => t + "|" + req.TagAliases[i]).ToArray());
        }

        /// <summary>Adds "key|..." entries to a string[] parameter of a group, replacing entries with the same key.</summary>
        private static byte[] AddEntries(Request r, string group, string parameter, string[] keys, string[] entries)
        {
            SectionStore s = Section(r);
            var list = ((string[])s.Get(group, parameter, out string error))?.ToList();
            if (error != null)
                return r.Error(error);
            for (int i = 0; i < keys.Length; i++)
            {
                list.RemoveAll(e => e.Split('|')[0] == keys[i]);
                list.Add(entries[i]);
            }
            return Done(r, s.Set(group, new[] { parameter }, new object[] { list.ToArray() }));
        }

        /// <summary>AddAEOPCServer: values {1, server}.</summary>
        [Command(149)]
        internal static byte[] AddAEOPCServer(Request r)
        {
            FENREVEL_Value[] values = r.Read<Set_With_FENREVEL_Values>().FENREVELValues ?? new FENREVEL_Value[0];
            if (values.Length < 2)
                return r.Error("The server name is missing");
            SectionStore s = Section(r);
            return Done(r, s.Add(values[1].GetValue() as string));
        }

        /// <summary>SetAEOPCServerParameter: values {1, server, attributes for comment}.</summary>
        [Command(150)]
        internal static byte[] SetAEOPCServerParameter(Request r)
        {
            FENREVEL_Value[] values = r.Read<Set_With_FENREVEL_Values>().FENREVELValues ?? new FENREVEL_Value[0];
            if (values.Length < 3)
                return r.Error("The server name or the value is missing");
            SectionStore s = Section(r);
            return Done(r, s.Set(values[1].GetValue() as string, new[] { "AttributesForComment" }, new[] { values[2].GetValue() }));
        }

        /// <summary>Driver interface properties: names and values of the group named in the request.</summary>
        [Command(209, PackedReply = true)]
        internal static byte[] GetDriverInterfaceProperties(Request r)
        {
            var req = r.Read<Get_Properties>();
            SectionStore s = Section(r);
            object[] values = s.GetAll(req.Name, out string error);
            if (error != null)
                return r.Reply(new Get_Properties_Result { Success = false, ErrorString = error });
            return r.Reply(new Get_Properties_Result { Success = true, ErrorString = "", Names = s.Parameters, FENREVELValues = values.Select(v => new FENREVEL_Value(v)).ToArray() });
        }

        /// <summary>Driver interface properties: the first "Name" pair picks the group, the other pairs are set.</summary>
        [Command(210)]
        internal static byte[] SetDriverInterfaceProperties(Request r)
        {
            var req = r.Read<Set_Properties>();
            string[] names = req.ParameterNames ?? new string[0];
            object[] values = (req.FENREVELValues ?? new FENREVEL_Value[0]).Select(v => v?.GetValue()).ToArray();
            if (names.Length == 0 || names[0] != SectionStore.NameParameter || values.Length != names.Length)
                return r.Error("The first parameter must be the Name of the driver interface");
            string group = values[0] as string;
            SectionStore s = Section(r);
            return Done(r, s.Set(group, names.Skip(1).ToArray(), values.Skip(1).ToArray()));
        }

        /// <summary>{"Success"} when error is null, else {"Error", error}.</summary>
        internal static byte[] Done(Request r, string error)
        {
            return error == null ? r.Ok() : r.Error(error);
        }
    }
}
