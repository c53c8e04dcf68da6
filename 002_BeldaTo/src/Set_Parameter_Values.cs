/*
 * Writes several parameters in one group through the ParameterNames and FENREVELValues arrays,
 * with the credentials in UEP and an Adding flag. The class does not check that the two arrays
 * match in length.
 */
using ProtoBuf;
using System;

namespace BeldaTo
{

[ProtoContract]
[Serializable]
class Set_Parameter_Values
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
    internal string[] ParameterNames { get; set; }

    [ProtoMember(4)]
    internal string GroupName { get; set; }

    [ProtoMember(5)]
    internal FENREVEL_Value[] FENREVELValues { get; set; }

    /// <summary>
    /// Adding is false unless set. It is a plain bool at tag 6 with no logic attached here.
    /// </summary>
    [ProtoMember(6)]
    internal bool Adding { get; set; }
}
}
