// A stand-in for the engine service: service info, diagnostics and licence
// info. The stand-in answers as an unlicensed engine: not fully licensed, no tags licensed,
// no maintenance paid.
using System;
using System.Collections.Generic;
using System.Linq;
using BeldaTo;

namespace FENREVELService
{
    internal static class InfoHandlers
    {
        internal const string LicenseString = "Unlicensed";

        /// <summary>GetAssemblyVersion: {"Success", version}.</summary>
        [Command(301)]
        private static byte[] GetAssemblyVersion(Request r)
        {
            return r.Ok(EngineServer.AssemblyVersion);
        }

        /// <summary>GetSystemStatus: status lines computed from the state.</summary>
        [Command(304, PackedReply = true)]
        private static byte[] GetSystemStatus(Request r)
        {
            EngineState s = r.State;
            return r.Reply(new System_Status
            {
                Success = true,
                ErrorString = "",
                theStrings = new[]
                {
                    "Version: " + r.Version,
                    "Runtime: " + (s.InRuntime ? "Running" : "Stopped"),
                    "License: " + LicenseString,
                    "Tags: " + s.TagCount,
                    "Clients Connected: " + s.Clients.Count(c => c.User != null),
                    "System Errors: " + (CurrentErrors(s).Any() ? "Yes" : "No"),
                },
            });
        }

        /// <summary>
        /// GetSystemErrors: with SystemType blank the system types, with Group blank the groups of
        /// the type, with Category blank the categories of the group, each flagged when one of its
        /// categories is in error now; with all three the messages of that category, newest first (the
        /// program's System Errors page shows the first as the category's state, the rest as its history).
        /// </summary>
        [Command(329, PackedReply = true)]
        private static byte[] GetSystemErrors(Request r)
        {
            Get_System_Errors q = r.Read<Get_System_Errors>();
            List<SystemErrorEntry> all = r.State.SystemErrors;
            r.State.SystemErrorsRead = all.Count;
            System_Error_Data[] result;
            if (string.IsNullOrEmpty(q.SystemType))
            {
                result = Names(all, e => e.SystemType, r.State);
            }
            else if (string.IsNullOrEmpty(q.Group))
            {
                result = Names(all.Where(e => e.SystemType == q.SystemType), e => e.Group, r.State);
            }
            else if (string.IsNullOrEmpty(q.Category))
            {
                result = Names(all.Where(e => e.SystemType == q.SystemType && e.Group == q.Group), e => e.Category, r.State);
            }
            else
            {
                result = all.Where(e => e.SystemType == q.SystemType && e.Group == q.Group && e.Category == q.Category).Reverse()
                    .Select(e => new System_Error_Data { IsError = e.IsError, ErrorTime = e.Time, Message = e.Message })
                    .ToArray();
            }
            return r.Reply(new System_Errors_Result { Success = true, ErrorString = "", SystemErrors = result });
        }

        private static System_Error_Data[] Names(IEnumerable<SystemErrorEntry> entries, Func<SystemErrorEntry, string> name, EngineState s)
        {
            HashSet<SystemErrorEntry> current = new HashSet<SystemErrorEntry>(CurrentErrors(s));
            return entries.GroupBy(name)
                .Select(g => new System_Error_Data
                {
                    Message = g.Key,
                    IsError = g.Any(current.Contains),
                    ErrorTime = g.Max(e => e.Time),
                })
                .ToArray();
        }

        /// <summary>The last message of each category whose last message is an error.</summary>
        internal static IEnumerable<SystemErrorEntry> CurrentErrors(EngineState s)
        {
            return s.SystemErrors
                .GroupBy(e => Tuple.Create(e.SystemType, e.Group, e.Category))
                .Select(g => g.Last())
                .Where(e => e.IsError);
        }

        /// <summary>GetClientUsers: "user@address" for each identified connection, "Anonymous" for the anonymous user.</summary>
        [Command(330)]
        private static byte[] GetClientUsers(Request r)
        {
            return r.Reply(r.State.Clients
                .Where(c => c.User != null)
                .Select(c => (c.User == "" ? "Anonymous" : c.User) + "@" + c.Address)
                .ToArray());
        }

        /// <summary>GetLiveDataCloudNodesConnected: the hosting names of the Live Data Cloud servers kept with hosting enabled.</summary>
        [Command(27)]
        private static byte[] GetLiveDataCloudNodesConnected(Request r)
        {
            return r.Reply(new Connected_Nodes { Result = "Success", ErrorString = "", Nodes = DataRouteCommands.HostingNames(r.State, true) });
        }

        /// <summary>GetLicenseString.</summary>
        [Command(344)]
        private static byte[] GetLicenseString(Request r)
        {
            return r.Reply(LicenseString);
        }

        /// <summary>GetFullyLicensed: an unlicensed engine.</summary>
        [Command(359)]
        private static byte[] GetFullyLicensed(Request r)
        {
            return r.Reply(false);
        }

        /// <summary>GetMaintenanceExpiration, MM/DD/YYYY: no maintenance paid, so no date (zeros, as an empty licence formats).</summary>
        [Command(307)]
        private static byte[] GetMaintenanceExpiration(Request r)
        {
            return r.Reply("00/00/0000");
        }

        /// <summary>GetNumberOfTagsAllowed: nothing is licensed.</summary>
        [Command(302)]
        private static byte[] GetNumberOfTagsAllowed(Request r)
        {
            return r.Reply(0);
        }

        /// <summary>GetNumberOfTagsUsed: the tags in the stand-in's tag tree.</summary>
        [Command(303)]
        private static byte[] GetNumberOfTagsUsed(Request r)
        {
            return r.Reply(r.State.TagCount);
        }

        /// <summary>GetOEMCode.</summary>
        [Command(314)]
        private static byte[] GetOEMCode(Request r)
        {
            return r.Reply(new Result_Value_String { Success = true, ErrorString = "", Value = r.State.OEMCode });
        }

        /// <summary>SetOEMCode.</summary>
        [Command(315)]
        private static byte[] SetOEMCode(Request r)
        {
            r.State.OEMCode = r.Read<Ver_User_Pass_String>().StringValue ?? "";
            return r.Reply(new Result_And_ErrorString { Success = true, ErrorString = "" });
        }
    }
}
