/*
 * Asks for one property of one parameter on a tag, located by ParameterName, PropertyName, TagName
 * and ReferenceGroup, with the credentials in UEP. Set_Tag_Parameter_Value uses the same tags 3 to
 * 6 for these members and adds the value at tag 7.
 */
using ProtoBuf;
using System;

namespace BeldaTo
{

[ProtoContract]
[Serializable]
class Get_Tag_Parameter_Value
{
    [ProtoMember(1)]
    internal short Version { get; set; }

    [ProtoMember(2)]
    internal U_EP UEP { get; set; }

    internal string UserName
    {
        get
        {
            if (UEP == null) return "";
            return UEP.UserName;
        }

        set
        {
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
            // Creating U_EP here leaves its name empty until UserName is set.
            if (UEP == null)
                UEP = new U_EP("", value);
            else
                UEP.EncryptedPassword = value;
        }
    }

    [ProtoMember(3)]
    internal string ParameterName { get; set; }

    [ProtoMember(4)]
    internal string PropertyName { get; set; }

    [ProtoMember(5)]
    internal string TagName { get; set; }

    [ProtoMember(6)]
    internal string ReferenceGroup { get; set; }
}
}
