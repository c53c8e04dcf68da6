/*
 * Asks for one named parameter in a group, with the credentials kept in UEP. UserName and
 * EncryptedPassword carry no ProtoMember, so protobuf-net sees only UEP.
 */
using ProtoBuf;
using System;

namespace BeldaTo
{

[ProtoContract]
[Serializable]
class Get_Parameter_Value
{
    [ProtoMember(1)]
    internal short Version { get; set; }

    [ProtoMember(2)]
    internal U_EP UEP { get; set; }

    internal string UserName
    {
        get
        {
            // An absent UEP yields an empty name, so callers need no null check.
            if (UEP == null) return "";
            return UEP.UserName;
        }

        set
        {
            // The first assignment creates the U_EP and leaves the password slot empty.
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
    internal string ParameterName { get; set; }

    [ProtoMember(4)]
    internal string GroupName { get; set; }
}
}
