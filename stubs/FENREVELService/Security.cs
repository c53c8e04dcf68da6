// A stand-in for the engine service: security groups and users. Groups live in
// the SecurityGroups section store; users are the core's Users (name -> encrypted password, checked
// at log-in) with their group in EngineState.UserGroups. Both are defined by CSV import and by the
// property commands (Properties.cs); 116/117 save and load the groups to a file.
using System;
using System.IO;
using System.Linq;
using System.Text;
using BeldaTo;
using ProtoBuf;

namespace FENREVELService
{
    internal static class SecurityCommands
    {
        private const string UsersHeader = "Name,Password,EncryptedPassword,Group";

        private static SectionStore Groups(Request r)
        {
            return r.State.Sections[SectionStore.SecurityGroups];
        }

        [Command(104)]
        internal static byte[] RemoveSecurityGroup(Request r)
        {
            string error = Groups(r).Remove(r.Read<Ver_User_Pass_String>().StringValue);
            return error == null ? r.Ok() : r.Error(error);
        }

        [Command(137)]
        internal static byte[] RemoveSecurityUser(Request r)
        {
            string user = r.Read<Ver_User_Pass_String>().StringValue;
            if (user == null || !r.State.Users.Remove(user))
                return r.Error("User " + user + " does not exist");
            r.State.UserGroups.Remove(user);
            r.State.PasswordKeys.Remove(user);
            return r.Ok();
        }

        [Command(112)]
        internal static byte[] SecurityCSVHeader(Request r)
        {
            return r.Reply(Groups(r).Header());
        }

        /// <summary>
        /// Security groups as CSV: one field set whose first line the library replaces by the header,
        /// named after the file chosen in StringValue (the program writes it under that name).
        /// </summary>
        [Command(113, PackedReply = true)]
        internal static byte[] SecurityCSVExport(Request r)
        {
            SectionStore groups = Groups(r);
            string file = Path.GetFileName(r.Read<Ver_User_Pass_String>().StringValue ?? "");
            string[] lines = new[] { groups.Header() }.Concat(groups.Export()).ToArray();
            return r.Reply(new CSV_DB_With_Fields_Export { Success = true, ErrorString = "", CSVDBFields = new[] { new CSV_DB_Fields { DBName = file == "" ? "Security.csv" : file, CSVStrings = lines } } });
        }

        /// <summary>
        /// Security groups CSV import: the lines in CSVStrings (the library), or from version 2 the
        /// file names in CSVStrings with each file's lines in SubStrings (the program), of which the
        /// first, the file chosen, holds the groups.
        /// </summary>
        [Command(115)]
        internal static byte[] SecurityCSVImport(Request r)
        {
            var req = r.Read<CSV_Import_With_SubArrays>();
            string[] lines = req.Version >= 2 ? req.SubStrings?.FirstOrDefault()?.StringValues : req.CSVStrings;
            string summary = Groups(r).Import(lines, out string error);
            return error != null ? r.Error(error) : r.Ok(summary);
        }

        [Command(145)]
        internal static byte[] SecurityUsersCSVHeader(Request r)
        {
            return r.Reply(UsersHeader);
        }

        /// <summary>Users as CSV: {"Success", lines...}, the password only in its encrypted form.</summary>
        [Command(146, PackedReply = true)]
        internal static byte[] SecurityUsersCSVExport(Request r)
        {
            string[] lines = new[] { "Success" }.Concat(r.State.Users.Select(u =>
                Csv.Line(new[] { u.Key, "", u.Value ?? "", r.State.UserGroups.TryGetValue(u.Key, out string g) ? g : "" }))).ToArray();
            if (r.Version < 303)
                return r.Reply(lines);
            var reply = new Strings_with_Encryption();
            reply.SetStrings(lines);
            return r.Reply(reply);
        }

        /// <summary>
        /// Users CSV import: a header of any of Name (required), Password (plain, encrypted here),
        /// EncryptedPassword (as exported) and Group (an existing security group); a user that exists is
        /// updated, else added. Nothing is changed when a line is wrong. The program sends it as 385 to
        /// engines 303-310, its lines packed (UsersCSVWithEncryption).
        /// </summary>
        [Command(147)]
        [Command(385)]
        internal static byte[] SecurityUsersCSVImport(Request r)
        {
            string[] sent = r.Packet.CommandNumber % 1000 == 385 ? r.Read<UsersCSVWithEncryption>().GetStrings() : r.Read<Ver_User_Pass_Strings>().StringValues;
            string[] lines = (sent ?? new string[0]).Where(l => !string.IsNullOrWhiteSpace(l)).ToArray();
            if (lines.Length == 0)
                return r.Error("No CSV strings to import");
            string[] columns = Csv.Split(lines[0]);
            string[] known = Csv.Split(UsersHeader);
            string unknown = columns.FirstOrDefault(c => !known.Contains(c));
            if (unknown != null)
                return r.Error("Unknown column " + unknown);
            if (!columns.Contains("Name"))
                return r.Error("The header must have a Name column");
            var users = lines.Skip(1).Select(l => Csv.Split(l)).ToArray();
            for (int i = 0; i < users.Length; i++)
            {
                if (users[i].Length != columns.Length || string.IsNullOrEmpty(Cell(columns, users[i], "Name")))
                    return r.Error("Line " + (i + 2) + " does not match the header or has no name");
                string group = Cell(columns, users[i], "Group");
                if (!string.IsNullOrEmpty(group) && !Groups(r).Exists(group))
                    return r.Error("Line " + (i + 2) + ": security group " + group + " does not exist");
            }
            int added = 0, updated = 0;
            foreach (string[] cells in users)
            {
                string name = Cell(columns, cells, "Name");
                string password = Cell(columns, cells, "Password");
                string encrypted = Cell(columns, cells, "EncryptedPassword");
                if (r.State.Users.TryGetValue(name, out string current))
                    updated++;
                else
                {
                    added++;
                    current = "";
                }
                r.State.Users[name] = !string.IsNullOrEmpty(password) ? EngineState.EncryptPassword(password) : !string.IsNullOrEmpty(encrypted) ? encrypted : current;
                if (r.State.Users[name] != current)
                    r.State.PasswordKeys.Remove(name);
                if (columns.Contains("Group"))
                    r.State.UserGroups[name] = Cell(columns, cells, "Group");
            }
            return r.Ok(added + " added, " + updated + " updated");
        }

        private static string Cell(string[] columns, string[] cells, string column)
        {
            int i = Array.IndexOf(columns, column);
            return i < 0 ? null : cells[i];
        }
    }

    /// <summary>
    /// The users CSV import as the program sends it to engines 303-310 (its Ver_User_Pass_Strings_with_Encryption):
    /// the lines serialized and packed with AesOperation under a key made from Seed, as that class packs them.
    /// </summary>
    [ProtoContract]
    internal class UsersCSVWithEncryption
    {
        [ProtoMember(3)]
        internal byte[] PackedValueFromRequest { get; set; }

        [ProtoMember(4)]
        internal int Seed { get; set; }

        internal string[] GetStrings()
        {
            if (PackedValueFromRequest == null)
                return null;
            return Serializer.Deserialize<string[]>(new MemoryStream(Unseal(Seed, "REPLACE_WITH_32_CHARACTER_KEY___", PackedValueFromRequest)));
        }

        /// <summary>What the program's message classes pack with AesOperation under the key made from their Seed and base key.</summary>
        internal static byte[] Unseal(int seed, string baseKey, byte[] packed)
        {
            string key = (seed - 3274).ToString();
            key += baseKey.Substring(0, Math.Max(0, 32 - key.Length));
            return AesOperation.DecryptBytes(Encoding.UTF8.GetBytes(key), packed);
        }
    }
}
