/*
 * Protobuf reply to a database read: success flag, error text, and the result as raw bytes.
 */
using ProtoBuf;

namespace BeldaTo
{
    [ProtoContract]
    [System.Serializable]
    internal class Get_Database_Data_Response
    {
        [ProtoMember(1)]
        internal bool Success { get; set; }
        [ProtoMember(2)]
        internal string ErrorString { get; set; }
        [ProtoMember(3)]
        internal byte[] DataAsBytes { get; set; }
    }
}
