/*
 * Writes one parameter value with the same tags 1 to 5 as Set_Parameter_Value, and adds a second
 * U_EP at tag 6 as UEPValue. UserName and EncryptedPassword work on UEP only, while UserNameValue
 * and EncryptedPasswordValue work on UEPValue only, so the two pairs never overwrite each other.
 */
using ProtoBuf;
using System;

namespace BeldaTo
{
[ProtoContract]
[Serializable]
class Set_Parameter_Value_with_U_EP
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

    [ProtoMember(5)]
    internal FENREVEL_Value FENREVELValue { get; set; }

    [ProtoMember(6)]
    internal U_EP UEPValue { get; set; }

    internal string UserNameValue
    {
        get
        {
            if (UEPValue == null) return "";
            return UEPValue.UserName;
        }

        set
        {
            // Like UEP, UEPValue is built lazily. Setting UserNameValue on a fresh message creates
            // U_EP(value, "") at tag 6 while UEP stays null.
            if (UEPValue == null)
                UEPValue = new U_EP(value, "");
            else
                UEPValue.UserName = value;
        }
    }

    internal string EncryptedPasswordValue
    {
        get
        {
            if (UEPValue == null) return "";
            return UEPValue.EncryptedPassword;
        }
        set
        {
            if (UEPValue == null)
                UEPValue = new U_EP("", value);
            else
                UEPValue.EncryptedPassword = value;
        }
    }

}
}
