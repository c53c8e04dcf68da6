/*
 * Protobuf reply with the same three members and numbers as Strings_Result, so the two share one
 * wire layout.
 */
using ProtoBuf;

namespace BeldaTo
{
    [ProtoContract]
    [System.Serializable]
    internal class System_Status
    {
        [ProtoMember(1)]
        internal bool Success { get; set; }
        [ProtoMember(2)]
        internal string ErrorString { get; set; }
        [ProtoMember(3)]
        internal string[] theStrings { get; set; }
    }
}
