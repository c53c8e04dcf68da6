// A stand-in for the engine service: the configuration file each section last saved or loaded, asked
// for before every Load/Save dialog of the program (a bare String, "" before the first save or load),
// kept in EngineState.LastUsedPaths by the save and load handlers.
using System.Collections.Generic;
using BeldaTo;

namespace FENREVELService
{
    internal static class LastPathsCommands
    {
        // Command -> the LastUsedPaths key its section's save and load handlers record under.
        private static readonly Dictionary<int, string> s_Keys = new Dictionary<int, string>
        {
            { 118, "Tags" },
            { 120, SectionStore.Report },
            { 122, SectionStore.SecurityGroups },
            { 124, SectionStore.AlarmLogging },
            { 126, SectionStore.AlarmNotification },
            { 128, SectionStore.DataLogging },
            { 130, SectionStore.Recipe },
            { 132, SectionStore.UDPBroadcast },
            { 133, SectionStore.UDPReceive },
            { 134, SectionStore.RemoteSCADAHosting },
            { 135, SectionStore.AEOPCServers },
            { 390, SectionStore.DataRoute },
        };

        [Command(118)]
        [Command(120)]
        [Command(122)]
        [Command(124)]
        [Command(126)]
        [Command(128)]
        [Command(130)]
        [Command(132)]
        [Command(133)]
        [Command(134)]
        [Command(135)]
        [Command(390)]
        internal static byte[] LastUsedConfigurationFilePath(Request r)
        {
            return r.Reply(r.State.LastUsedPaths.TryGetValue(s_Keys[r.Packet.CommandNumber % 1000], out string path) ? path : "");
        }
    }
}
