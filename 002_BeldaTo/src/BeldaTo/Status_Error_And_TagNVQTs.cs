/*
 * Same layout as Status_Error_And_TagNQs, except that member 5 holds TagNVQT entries instead of
 * TagNQ; member 6 still holds GroupNQ entries.
 */
using ProtoBuf;

namespace BeldaTo
{
    [ProtoContract]
    [System.Serializable]
    internal class Status_Error_And_TagNVQTs
    {
        [ProtoMember(1)]
        internal bool Runtime { get; set; }
        [ProtoMember(2)]
        internal string LicenseString { get; set; }
        [ProtoMember(3)]
        internal bool SystemErrorHasOccurredAndNotRead { get; set; }
        [ProtoMember(4)]
        internal bool SystemErrorExists { get; set; }
        [ProtoMember(5)]
        internal TagNVQT[] TagNVQTs { get; set; }
        [ProtoMember(6)]
        internal GroupNQ[] GroupNQs { get; set; }
    }
}
