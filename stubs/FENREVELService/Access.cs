// A stand-in for the engine service: tag access checks and HTML client tokens (commands 326-328),
// from the users and the security groups the stand-in keeps.
using System;
using BeldaTo;

namespace FENREVELService
{
    internal static class AccessHandlers
    {
        /// <summary>GetToken: a new token for the user the request is identified as (the core refuses unknown credentials).</summary>
        [Command(326)]
        internal static byte[] GetToken(Request r)
        {
            return r.Reply(Guid.NewGuid().ToString("N"));
        }

        /// <summary>CheckTagAccessRead.</summary>
        [Command(327)]
        internal static byte[] CheckTagAccessRead(Request r) => CheckTagAccess(r, "AllowRead");

        /// <summary>CheckTagAccessWrite.</summary>
        [Command(328)]
        internal static byte[] CheckTagAccessWrite(Request r) => CheckTagAccess(r, "AllowWrite");

        /// <summary>
        /// A user the engine knows, with the right password, gets every tag asked about when its
        /// security group allows the access (a user without a group has the groups' defaults, which
        /// allow it), and none when it does not; any other user is refused.
        /// </summary>
        private static byte[] CheckTagAccess(Request r, string access)
        {
            var req = r.Read<Check_Tag_Access>();
            string user = req.UserNameToCheck ?? "";
            if (!r.State.Users.ContainsKey(user) || !r.State.IsKnownLogin(user, req.EncryptedPasswordToCheck))
                return r.Error("Invalid user name or password for " + user);
            bool allowed = !r.State.UserGroups.TryGetValue(user, out string group) || string.IsNullOrEmpty(group)
                || r.State.Sections[SectionStore.SecurityGroups].Get(group, access, out string _) is bool b && b;
            return r.Ok(allowed ? req.Tags ?? new string[0] : new string[0]);
        }
    }
}
