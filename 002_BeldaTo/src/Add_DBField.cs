/*
 * Describes one field to add as a protobuf-net message: its name, tag, data type, string length
 * and group, with the credentials held in UEP. Only members marked ProtoMember are serialized, so
 * UserName and EncryptedPassword reach the wire only through UEP.
 */
using ProtoBuf;
using System;

namespace BeldaTo
{

[ProtoContract]
[Serializable]
class Add_DBField
{
    [ProtoMember(1)]
    internal short Version { get; set; }

    [ProtoMember(2)]
    internal U_EP UEP { get; set; }

    internal string UserName
    {
        get
        {
            // A missing UEP reads as an empty string rather than throwing.
            if (UEP == null) return "";
            return UEP.UserName;
        }

        set
        {
            // The first credential assignment creates UEP with the other slot empty. A later
            // assignment fills that slot on the same instance. For example, UserName = "a" then
            // EncryptedPassword = "b" leaves one U_EP holding both values.
            if (UEP == null)
                UEP = new U_EP(value, "");
            else
                UEP.UserName = value;
        }
    }

    internal string EncryptedPassword
    {
        get
        {
            if (UEP == null) return "";
            return UEP.EncryptedPassword;
        }
        set
        {
            if (UEP == null)
                UEP = new U_EP("", value);
            else
                UEP.EncryptedPassword = value;
        }
    }

    [ProtoMember(3)]
    internal string FieldName { get; set; }

    [ProtoMember(4)]
    internal string TagName { get; set; }

    [ProtoMember(5)]
    internal string DataType { get; set; }

    [ProtoMember(6)]
    internal int StringLength { get; set; }

    [ProtoMember(7)]
    internal string GroupName { get; set; }
    
}
}
