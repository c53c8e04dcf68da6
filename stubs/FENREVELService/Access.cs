// A stand-in for the engine service: tag access checks and HTML client tokens (commands 326-328).
using System;
using BeldaTo;

namespace FENREVELService
{
    internal static class AccessHandlers
    {
        /// <summary>GetToken: a new token.</summary>
        [Command(326)]
        internal static byte[] GetToken(Request r)
        {
            return r.Reply(Guid.NewGuid().ToString("N"));
        }

        /// <summary>CheckTagAccessRead.</summary>
        [Command(327)]
        internal static byte[] CheckTagAccessRead(Request r) => CheckTagAccess(r);

        /// <summary>CheckTagAccessWrite.</summary>
        [Command(328)]
        internal static byte[] CheckTagAccessWrite(Request r) => CheckTagAccess(r);

        /// <summary>
        /// A user the engine knows, with the right password, may read and write every tag asked about;
        /// any other is refused.
        /// </summary>
        private static byte[] CheckTagAccess(Request r)
        {
            var req = r.Read<Check_Tag_Access>();
            string user = req.UserNameToCheck ?? "";
            if (!r.State.Users.TryGetValue(user, out string encPw) || encPw != (req.EncryptedPasswordToCheck ?? ""))
                return r.Error("Invalid user name or password for " + user);
            return r.Ok(req.Tags ?? new string[0]);
        }
    }
}
