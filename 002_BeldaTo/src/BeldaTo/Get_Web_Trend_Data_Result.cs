/*
 * Protobuf reply with only a success flag and an error text.
 */
using ProtoBuf;

namespace BeldaTo
{
    [ProtoContract]
    [System.Serializable]
    internal class Get_Web_Trend_Data_Result
    {
        [ProtoMember(1)]
        internal bool Success { get; set; }
        [ProtoMember(2)]
        internal string ErrorString { get; set; }
    }
}
