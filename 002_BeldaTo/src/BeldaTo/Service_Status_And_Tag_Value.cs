/*
 * Protobuf reply combining one tag reading with service status. The value is given twice, as text
 * and as a FENREVEL_Value, with a boolean quality. Runtime, license text and the two system-error
 * flags follow the same layout as in Service_Status_And_Error_Status.
 */
using ProtoBuf;

namespace BeldaTo
{
    [ProtoContract]
    [System.Serializable]
    internal class Service_Status_And_Tag_Value
    {
        [ProtoMember(1)]
        internal bool Success { get; set; }
        [ProtoMember(2)]
        internal string ErrorString { get; set; }
        [ProtoMember(3)]
        internal string ValueAsString { get; set; }
        [ProtoMember(4)]
        internal FENREVEL_Value ValueAsFENREVELValue { get; set; }
        [ProtoMember(5)]
        internal bool Quality { get; set; }
        [ProtoMember(6)]
        internal bool Runtime { get; set; }
        [ProtoMember(7)]
        internal string LicenseString { get; set; }
        [ProtoMember(8)]
        internal bool SystemErrorHasOccurredAndNotRead { get; set; }
        [ProtoMember(9)]
        internal bool SystemErrorExists { get; set; }
    }
}
