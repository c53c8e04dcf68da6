/*
 * Protobuf message with runtime and stopped flags and a license text.
 */
using ProtoBuf;

namespace BeldaTo
{
    [ProtoContract]
    [System.Serializable]
    internal class Runtime_Stopped_License
    {
        [ProtoMember(1)]
        internal bool Runtime { get; set; }
        [ProtoMember(2)]
        internal bool Stopped { get; set; }
        [ProtoMember(3)]
        internal string LicenseString { get; set; }
    }
}
