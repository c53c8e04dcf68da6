// A stand-in for the engine service: the section commands that the configuration program sends and
// the library does not (data logging and recipe CSV with per-group field files, report export
// and test, alarm notification tests, UDP targets, adding security groups and users), served
// from the SectionStores and users in EngineState. The stand-in sends no mail, SMS or call: a test
// prints what it would send to the console and answers as a sent test.
using System;
using System.Linq;
using BeldaTo;

namespace FENREVELService
{
    internal static class SectionsProgramCommands
    {
        private static SectionStore Store(Request r, string section)
        {
            return r.State.Sections[section];
        }

        /// <summary>Data logging CSV import: master lines (the group column "Logging Group Name" or Name) and one field file per group.</summary>
        [Command(177)]
        internal static byte[] DataLoggingCSVImportWithFields(Request r)
        {
            return ImportWithFields(r, SectionStore.DataLogging, "Fields");
        }

        /// <summary>Data logging CSV export: {"Success", master lines...} and one field file per group.</summary>
        [Command(195, PackedReply = true)]
        internal static byte[] DataLoggingCSVExportWithFields(Request r)
        {
            return ExportWithFields(r, SectionStore.DataLogging, "Fields", "FieldName,TagName,DataType,StringLength");
        }

        [Command(178)]
        internal static byte[] RecipeCSVImportWithFields(Request r)
        {
            return ImportWithFields(r, SectionStore.Recipe, "Tags");
        }

        [Command(196, PackedReply = true)]
        internal static byte[] RecipeCSVExportWithFields(Request r)
        {
            return ExportWithFields(r, SectionStore.Recipe, "Tags", "Tag,Field Name,Data Type,Text Length");
        }

        /// <summary>
        /// Imports the master lines (the section's NameColumn in the header stands for Name), then sets each group's
        /// list parameter from the lines after the header of its field file, each line's cells joined with '|'.
        /// Nothing is changed when a field file names a group that neither exists nor is imported.
        /// </summary>
        internal static byte[] ImportWithFields(Request r, string section, string listParameter)
        {
            var req = r.Read<CSV_DB_With_Fields>();
            SectionStore s = Store(r, section);
            string[] lines = (req.CSVDBStrings ?? new string[0]).Where(l => !string.IsNullOrWhiteSpace(l)).ToArray();
            if (lines.Length > 0)
                lines[0] = Csv.Line(Csv.Split(lines[0]).Select(c => c.Trim() == s.NameColumn ? SectionStore.NameParameter : c.Trim()));
            CSV_DB_Fields[] fields = req.CSVDBFields ?? new CSV_DB_Fields[0];
            int nameColumn = lines.Length == 0 ? -1 : Array.IndexOf(Csv.Split(lines[0]), SectionStore.NameParameter);
            var imported = lines.Skip(1).Select(Csv.Split).Where(c => nameColumn >= 0 && nameColumn < c.Length).Select(c => c[nameColumn]);
            CSV_DB_Fields unknown = fields.FirstOrDefault(f => !s.Exists(f.DBName) && !imported.Contains(f.DBName));
            if (unknown != null)
                return r.Error(SectionStore.NotFound(unknown.DBName));
            string summary = s.Import(lines, out string error);
            if (error != null)
                return r.Error(error);
            foreach (CSV_DB_Fields f in fields)
            {
                string[] entries = (f.CSVStrings ?? new string[0]).Skip(1).Where(l => !string.IsNullOrWhiteSpace(l)).Select(l => string.Join("|", Csv.Split(l))).ToArray();
                s.Set(f.DBName, new[] { listParameter }, new object[] { entries });
            }
            return r.Ok(summary + ", " + fields.Length + " field lists");
        }

        /// <summary>The master lines after "Success", and per group its list parameter as a field file: the header, then one line per entry.</summary>
        internal static byte[] ExportWithFields(Request r, string section, string listParameter, string header)
        {
            SectionStore s = Store(r, section);
            CSV_DB_Fields[] fields = s.Names().Select(g => new CSV_DB_Fields
            {
                DBName = g,
                CSVStrings = new[] { header }.Concat(((string[])s.Get(g, listParameter, out string unused)).Select(e => Csv.Line(e.Split('|')))).ToArray(),
            }).ToArray();
            return r.Reply(new CSV_DB_With_Fields_Export { Success = true, ErrorString = "", CSVDBStrings = new[] { "Success" }.Concat(s.Export()).ToArray(), CSVDBFields = fields });
        }

        /// <summary>Report CSV export: {"Success", lines...}.</summary>
        [Command(271, PackedReply = true)]
        internal static byte[] ReportCSVExport(Request r)
        {
            return r.Reply(new[] { "Success" }.Concat(Store(r, SectionStore.Report).Export()).ToArray());
        }

        /// <summary>Test report e-mail of the report group in StringValue.</summary>
        [Command(272)]
        internal static byte[] TestReportEmail(Request r)
        {
            string group = r.Read<Ver_User_Pass_String>().StringValue;
            SectionStore s = Store(r, SectionStore.Report);
            object[] values = s.GetAll(group, out string error);
            if (error != null)
                return r.Error(error);
            Console.WriteLine("Test report e-mail, report " + group + ": " + string.Join(", ", s.Parameters.Zip(values, (p, v) => p + "=" + SectionStore.ToText(v))));
            return r.Ok();
        }

        [Command(245)]
        internal static byte[] TestEmailAlarmNotification(Request r)
        {
            return TestNotification(r, "e-mail", "EMailFromAddress", "EMailToAddress", "EMailOutgoingMailServer");
        }

        [Command(246)]
        internal static byte[] TestSMSAlarmNotification(Request r)
        {
            return TestNotification(r, "SMS", "SMSFromNumber", "SMSToNumber", "SMSAccountSID");
        }

        [Command(247)]
        internal static byte[] TestVoiceAlarmNotification(Request r)
        {
            return TestNotification(r, "voice call", "VoiceFromNumber", "VoiceToNumber", "VoiceAccountSID");
        }

        /// <summary>
        /// A test message of the group in StringValue, from its From setting to its To setting (or to the value of the tag
        /// named by TagFor..., when UseTagValueFor... is set) through its mail server or account; an error when one is blank.
        /// </summary>
        private static byte[] TestNotification(Request r, string kind, string from, string to, string through)
        {
            string group = r.Read<Ver_User_Pass_String>().StringValue;
            Func<string, string> value = NotificationSettings(r, group, out string error);
            if (error != null)
                return r.Error(error);
            bool byTag = value("UseTagValueFor" + to) == "True";
            string receiver = value(byTag ? "TagFor" + to : to);
            string blank = new[] { from, through }.FirstOrDefault(p => value(p) == "") ?? (receiver == "" ? to : null);
            if (blank != null)
                return r.Error("Alarm notification group " + group + " has no " + blank);
            Console.WriteLine("Test " + kind + " of alarm notification group " + group + " from " + value(from) + " to " + (byTag ? "the value of tag " : "") + receiver + " through " + value(through));
            return r.Ok();
        }

        /// <summary>The settings of an alarm notification group as text, by name; null with the error when there is no such group.</summary>
        private static Func<string, string> NotificationSettings(Request r, string group, out string error)
        {
            SectionStore s = Store(r, SectionStore.AlarmNotification);
            object[] values = s.GetAll(group, out error);
            return values == null ? null : (Func<string, string>)(p => SectionStore.ToText(values[Array.IndexOf(s.Parameters, p)]));
        }

        /// <summary>
        /// Verify from number: ServiceType 0 the SMS From number, else the voice one, with its account; {"Success", message},
        /// the program shows the message either way.
        /// </summary>
        [Command(248)]
        internal static byte[] VerifyFromNumber(Request r)
        {
            var req = r.Read<Verify_From_Number>();
            string kind = req.ServiceType == 0 ? "SMS" : "Voice";
            Func<string, string> value = NotificationSettings(r, req.GroupName, out string error);
            if (error != null)
                return r.Error(error);
            string number = value(kind + "FromNumber"), account = value(kind + "AccountSID");
            if (number == "" || account == "")
                return r.Error("Alarm notification group " + req.GroupName + " has no " + kind + (number == "" ? "FromNumber" : "AccountSID"));
            Console.WriteLine("Verify the " + kind + " from number " + number + " of account " + account + ", alarm notification group " + req.GroupName);
            return r.Ok("Verification of the " + kind + " from number " + number + " requested for " + req.GroupName);
        }

        /// <summary>UDP broadcast targets: each client IP and port is kept as group "IP:Port" of the UDPBroadcast store.</summary>
        [Command(190)]
        internal static byte[] AddUDPBroadcastIPAddress(Request r)
        {
            var req = r.Read<Add_IPAddress_And_Port>();
            if (string.IsNullOrEmpty(req.IPAddress))
                return r.Error("An IP address is required");
            return AddTarget(r, SectionStore.UDPBroadcast, req.IPAddress + ":" + req.Port, new[] { "Enabled", "IPAddress", "Port" }, new object[] { true, req.IPAddress, req.Port });
        }

        [Command(191)]
        internal static byte[] RemoveUDPBroadcastIPAddress(Request r)
        {
            var req = r.Read<Add_IPAddress_And_Port>();
            return SectionsCommands.Done(r, Store(r, SectionStore.UDPBroadcast).Remove(req.IPAddress + ":" + req.Port));
        }

        /// <summary>UDP receive ports: each kept as group "Port" of the UDPReceive store.</summary>
        [Command(192)]
        internal static byte[] AddUDPReceivePort(Request r)
        {
            int port = r.Read<Add_IPAddress_And_Port>().Port;
            return AddTarget(r, SectionStore.UDPReceive, port.ToString(), new[] { "Enabled", "Port" }, new object[] { true, port });
        }

        [Command(193)]
        internal static byte[] RemoveUDPReceivePort(Request r)
        {
            return SectionsCommands.Done(r, Store(r, SectionStore.UDPReceive).Remove(r.Read<Add_IPAddress_And_Port>().Port.ToString()));
        }

        private static byte[] AddTarget(Request r, string section, string name, string[] parameters, object[] values)
        {
            SectionStore s = Store(r, section);
            return SectionsCommands.Done(r, s.Add(name) ?? s.Set(name, parameters, values));
        }

        [Command(103)]
        internal static byte[] AddSecurityGroup(Request r)
        {
            return SectionsCommands.Done(r, Store(r, SectionStore.SecurityGroups).Add(r.Read<Ver_User_Pass_String>().StringValue));
        }

        /// <summary>Adds a user with no password and no group; the page then sets its properties.</summary>
        [Command(136)]
        internal static byte[] AddUser(Request r)
        {
            string user = r.Read<Ver_User_Pass_String>().StringValue;
            if (string.IsNullOrEmpty(user))
                return r.Error("A user name is required");
            if (r.State.Users.ContainsKey(user))
                return r.Error("User " + user + " already exists");
            r.State.Users[user] = "";
            return r.Ok();
        }
    }
}
