// A stand-in for the engine service: the core of its in-memory state (users, runtime, OEM code,
// system errors, connected clients).
using System;
using System.Collections.Generic;
using System.Linq;
using BeldaTo;

namespace FENREVELService
{
    internal partial class EngineState
    {
        /// <summary>Held by the core while one request is handled; requests of all connections run one at a time.</summary>
        internal readonly object Sync = new object();

        /// <summary>
        /// Users: name -> password as ClassSecEncrypt gives it (EncryptPassword). While it is empty
        /// the anonymous user ("", "") is accepted; once a user is defined only these pairs are.
        /// </summary>
        internal readonly Dictionary<string, string> Users = new Dictionary<string, string>(StringComparer.Ordinal);

        /// <summary>
        /// Users whose password the program set at 311 and later: it sends only the key ComputeABAsString(user,
        /// encrypted password), which CheckAB checks as it is (their entry in Users is null).
        /// </summary>
        internal readonly Dictionary<string, string> PasswordKeys = new Dictionary<string, string>(StringComparer.Ordinal);

        /// <summary>Runtime flag: StartRuntime (376) sets it, StopRuntime (377) clears it.</summary>
        internal bool InRuntime;

        /// <summary>OEM code (314/315).</summary>
        internal string OEMCode = "";

        /// <summary>System errors as GetSystemErrors (329) reports them, oldest first.</summary>
        internal readonly List<SystemErrorEntry> SystemErrors = new List<SystemErrorEntry>();

        /// <summary>How many of SystemErrors GetSystemErrors (329) has handed out; later errors are not read yet.</summary>
        internal int SystemErrorsRead;

        /// <summary>The interval, in ms, at which the engine asks watching clients to poll (317).</summary>
        internal int ClientPacketRate = 100;

        /// <summary>Open client connections (GetClientUsers, 330).</summary>
        internal readonly List<ClientInfo> Clients = new List<ClientInfo>();

        partial void CountTags(ref int count);

        /// <summary>The number of tags in the stand-in's tag tree.</summary>
        internal int TagCount
        {
            get
            {
                int count = 0;
                CountTags(ref count);
                return count;
            }
        }

        /// <summary>The password as the library's LogIn encrypts it before sending.</summary>
        internal static string EncryptPassword(string password)
        {
            return new ClassSecEncrypt("ENCRYPTION_KEY_PLACEHOLDER").EncryptData(password ?? "");
        }

        /// <summary>
        /// The (user, encrypted password) pairs accepted at log in: the users, or only the anonymous pair while there are none.
        /// The program's senders encrypt with other key phrases too (the tag browser; the alarm group browser), so each
        /// user is accepted with the password in each of those forms.
        /// </summary>
        internal List<KeyValuePair<string, string>> KnownLogins()
        {
            if (Users.Count == 0)
            {
                return new List<KeyValuePair<string, string>> { new KeyValuePair<string, string>("", "") };
            }
            return Users.Concat(s_ProgramPhrases.SelectMany(phrase => Users.Select(u => new KeyValuePair<string, string>(u.Key, InProgramPhrase(u.Value, phrase)))))
                .Where(u => u.Value != null).ToList();
        }

        private static readonly string[] s_ProgramPhrases = { "YOUR_ENCRYPTION_KEY", "<encryption-key>" };

        private static string InProgramPhrase(string encryptedPassword, string phrase)
        {
            try
            {
                string password = new ClassSecEncrypt("ENCRYPTION_KEY_PLACEHOLDER").DecryptData(encryptedPassword);
                return new ClassSecEncrypt(phrase).EncryptData(password);
            }
            catch (Exception)
            {
                return null; // an imported encrypted password that is not one
            }
        }

        /// <summary>The (user, key) pairs CheckAB accepts: ComputeABAsString of each known login, and the users' password keys.</summary>
        internal List<KeyValuePair<string, string>> LoginKeys()
        {
            return KnownLogins().Select(l => new KeyValuePair<string, string>(l.Key, ABFunctions.ComputeABAsString(l.Key, l.Value)))
                .Concat(PasswordKeys.Where(k => Users.ContainsKey(k.Key))).ToList();
        }

        internal bool IsKnownLogin(string user, string encryptedPassword)
        {
            string key = ABFunctions.ComputeABAsString(user ?? "", encryptedPassword ?? "");
            return LoginKeys().Any(l => l.Key == (user ?? "") && l.Value == key);
        }

        internal void AddSystemError(string systemType, string group, string category, string message, bool isError)
        {
            SystemErrors.Add(new SystemErrorEntry(systemType, group, category, message, isError, DateTime.Now));
        }
    }

    internal sealed class SystemErrorEntry
    {
        internal SystemErrorEntry(string systemType, string group, string category, string message, bool isError, DateTime time)
        {
            SystemType = systemType;
            Group = group;
            Category = category;
            Message = message;
            IsError = isError;
            Time = time;
        }

        internal string SystemType { get; }
        internal string Group { get; }
        internal string Category { get; }
        internal string Message { get; }
        /// <summary>True when this message put its category in error, false when it cleared it.</summary>
        internal bool IsError { get; }
        internal DateTime Time { get; }
    }

    /// <summary>One open client connection.</summary>
    internal sealed class ClientInfo
    {
        internal ClientInfo(string address)
        {
            Address = address;
        }

        /// <summary>Remote address and port.</summary>
        internal string Address { get; }

        /// <summary>The user the connection was identified as ("" anonymous), null while it is not identified.</summary>
        internal string User { get; set; }

        /// <summary>ComputeABAsString(User, encrypted password): the key of packed requests and replies.</summary>
        internal string Key { get; set; }
    }
}
