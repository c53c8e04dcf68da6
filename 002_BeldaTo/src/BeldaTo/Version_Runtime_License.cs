/*
 * Protobuf message describing the running service. It carries an int version, runtime flag,
 * license and expiration texts, runtime and OS flags, assembly version, base directory, and Active
 * Directory settings: an enable flag, an entry and a filter. Fields are identified by their
 * ProtoMember numbers, 1 to 12.
 */
using ProtoBuf;

namespace BeldaTo
{
    [ProtoContract]
    [System.Serializable]
    internal class Version_Runtime_License
    {
        [ProtoMember(1)]
        internal int Version { get; set; }
        [ProtoMember(2)]
        internal bool Runtime { get; set; }
        [ProtoMember(3)]
        internal string LicenseString { get; set; }
        [ProtoMember(4)]
        internal string MtcExpirationString { get; set; }
        [ProtoMember(5)]
        internal bool NetCore { get; set; }
        [ProtoMember(6)]
        internal bool WinOS { get; set; }
        [ProtoMember(7)]
        internal bool LinuxOS { get; set; }
        [ProtoMember(8)]
        internal string AssemblyVersion { get; set; }
        [ProtoMember(9)]
        internal string BaseDirectory { get; set; }
        [ProtoMember(10)]
        internal bool EnableActiveDirectory { get; set; }
        [ProtoMember(11)]
        internal string ActiveDirectoryEntry { get; set; }
        [ProtoMember(12)]
        internal string ActiveDirectoryFilter { get; set; }
    }
}
