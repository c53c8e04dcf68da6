// A stand-in for the engine service: what the program's pages ask when they connect and on their
// status timer. 319 (and its legacy twin) are answered before any log-in, as 300 is; 383 is the
// log-in check, reached only by an identified connection (the core refuses the others).
using System;
using System.Linq;
using System.Runtime.InteropServices;
using BeldaTo;

namespace FENREVELService
{
    internal static class ConnectHandlers
    {
        /// <summary>GetVersionInRuntimeAndLicenseString: Version_Runtime_License; no maintenance message.</summary>
        [Command(319)]
        private static byte[] VersionRuntimeLicense(Request r)
        {
            return r.Reply(new Version_Runtime_License
            {
                Version = r.Version,
                Runtime = r.State.InRuntime,
                LicenseString = InfoHandlers.LicenseString,
                MtcExpirationString = "",
                NetCore = true,
                WinOS = RuntimeInformation.IsOSPlatform(OSPlatform.Windows),
                LinuxOS = RuntimeInformation.IsOSPlatform(OSPlatform.Linux),
                AssemblyVersion = EngineServer.AssemblyVersion,
                BaseDirectory = AppContext.BaseDirectory,
            });
        }

        /// <summary>The legacy call: {version, runtime, licence, maintenance, .NET Core, Windows, Linux, assembly version, base directory}.</summary>
        [Legacy("GetVersionInRuntimeAndLicenseString")]
        private static object[] LegacyVersionRuntimeLicense(LegacyRequest r)
        {
            return new object[]
            {
                r.Version, r.State.InRuntime, InfoHandlers.LicenseString, "", true,
                RuntimeInformation.IsOSPlatform(OSPlatform.Windows), RuntimeInformation.IsOSPlatform(OSPlatform.Linux),
                EngineServer.AssemblyVersion, AppContext.BaseDirectory,
            };
        }

        /// <summary>The log-in check: {"Success", user} for the user the connection is identified as.</summary>
        [Command(383)]
        private static byte[] LogInCheck(Request r)
        {
            return r.Ok(r.User);
        }

        /// <summary>Service_Status_And_Error_Status, the status line of every page.</summary>
        [Command(323)]
        private static byte[] ServiceStatusAndErrorStatus(Request r)
        {
            EngineState s = r.State;
            return r.Reply(new Service_Status_And_Error_Status
            {
                Runtime = s.InRuntime,
                LicenseString = InfoHandlers.LicenseString,
                SystemErrorHasOccurredAndNotRead = UnreadError(s),
                SystemErrorExists = InfoHandlers.CurrentErrors(s).Any(),
            });
        }

        /// <summary>
        /// The status of 323 with the quality of every tag and group (the Tags page), as the tags page
        /// reads it (TagsProgramHandlers.Quality); a group is good when no tag under it is bad, the root
        /// when no tag is.
        /// </summary>
        [Command(401)]
        private static byte[] StatusErrorAndTagNQs(Request r)
        {
            EngineState s = r.State;
            string[] bad = s.Tags.Where(t => !TagsProgramHandlers.Quality(s, t.Value)).Select(t => t.Key).ToArray();
            return r.Reply(new Status_Error_And_TagNQs
            {
                Runtime = s.InRuntime,
                LicenseString = InfoHandlers.LicenseString,
                SystemErrorHasOccurredAndNotRead = UnreadError(s),
                SystemErrorExists = InfoHandlers.CurrentErrors(s).Any(),
                TagNQs = s.Tags.Keys.Select(t => new TagNQ { FullName = t, ShortName = ShortName(t), Quality = !bad.Contains(t) }).ToArray(),
                GroupNQs = new[] { RootQuality(bad) }.Concat(s.TagGroups.Select(g => GroupQuality(g, bad))).ToArray(),
            });
        }

        internal static GroupNQ GroupQuality(string group, string[] badTags)
        {
            int bad = badTags.Count(t => TagTree.InGroup(t, group, true));
            return new GroupNQ { FullName = group, ShortName = ShortName(group), Quality = bad == 0, NumberOfBadTags = bad };
        }

        /// <summary>The tags page's name of the root group (its m_RootNameGroup), under which the page reads the root's entry.</summary>
        internal const string RootGroup = "!@#*^%gxrzbt*&%Group";

        /// <summary>The root group's entry: the quality of every tag.</summary>
        internal static GroupNQ RootQuality(string[] badTags)
        {
            return new GroupNQ { FullName = RootGroup, ShortName = RootGroup, Quality = badTags.Length == 0, NumberOfBadTags = badTags.Length };
        }

        private static string ShortName(string full)
        {
            return full.Substring(full.LastIndexOf('.') + 1);
        }

        /// <summary>An error was added since GetSystemErrors last handed them out.</summary>
        private static bool UnreadError(EngineState s)
        {
            return s.SystemErrors.Skip(s.SystemErrorsRead).Any(e => e.IsError);
        }
    }
}
