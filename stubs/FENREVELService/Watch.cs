// A stand-in for the engine service: the watch window's node clients (ClassClientNetworkNode): the
// version and poll rate (317), then the values of the tags watched (322), from the tag tree.
using System;
using System.Globalization;
using System.Linq;
using BeldaTo;

namespace FENREVELService
{
    internal static class WatchHandlers
    {
        /// <summary>GetVersionAndClientPacketRate, the node client's first request, answered before any log-in (as 300 is).</summary>
        [Command(317)]
        private static byte[] VersionAndClientPacketRate(Request r)
        {
            return r.Reply(new Response_GetVersionAndClientPacketRate { FENREVELVersion = (short)r.Version, ClientPacketRate = r.State.ClientPacketRate });
        }

        /// <summary>
        /// Tag values by name: each tag's Value, of the quality the tags page reads (TagsProgramHandlers.Quality);
        /// a tag the engine does not hold is bad.
        /// </summary>
        [Command(322)]
        private static byte[] TagValues(Request r)
        {
            string[] names = r.Read<Ver_User_Pass_Strings>().StringValues ?? new string[0];
            TagRecord[] tags = names.Select(n => r.State.Tags.TryGetValue(n ?? "", out TagRecord t) ? t : null).ToArray();
            int value = TagTree.ParameterIndex("Value");
            string now = DateTime.Now.ToString(CultureInfo.InvariantCulture);
            return r.Reply(new Get_Tag_Values_Result
            {
                Success = true,
                ErrorString = "",
                ValuesAsStrings = tags.Select(t => t == null ? "" : SectionStore.ToText(TagTree.Get(t, value, TagTree.PropertyIndex("Value")))).ToArray(),
                TimestampsAsStrings = tags.Select(t => now).ToArray(),
                Qualities = tags.Select(t => t != null && TagsProgramHandlers.Quality(r.State, t)).ToArray(),
            });
        }
    }
}
