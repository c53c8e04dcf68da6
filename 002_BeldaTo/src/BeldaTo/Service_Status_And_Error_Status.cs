/*
 * Protobuf status message: runtime flag, license text, and two flags for whether a system error
 * exists and whether one occurred and is still unread.
 */
using ProtoBuf;

namespace BeldaTo
{
    [ProtoContract]
    [System.Serializable]
    internal class Service_Status_And_Error_Status
    {
        [ProtoMember(1)]
        internal bool Runtime { get; set; }
        [ProtoMember(2)]
        internal string LicenseString { get; set; }
        [ProtoMember(3)]
        internal bool SystemErrorHasOccurredAndNotRead { get; set; }
        [ProtoMember(4)]
        internal bool SystemErrorExists { get; set; }
    }
}
