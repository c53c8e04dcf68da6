/*
 * Protobuf reply with a success flag, error text and a list of string arrays.
 */
using ProtoBuf;

namespace BeldaTo
{
    [ProtoContract]
    [System.Serializable]
    internal class Get_Tag_Names_From_Tag_IDs_Result
    {
        [ProtoMember(1)]
        internal bool Success { get; set; }
        [ProtoMember(2)]
        internal string ErrorString { get; set; }
        /// <summary>
        /// A newly constructed instance holds an empty array here, not null.
        /// </summary>
        [ProtoMember(3)]
        internal Strings_Array[] ArrayOfStringArrays { get; set; } = new Strings_Array[0];
    }
}
